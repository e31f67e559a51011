/*
 * Provides helpers for MICR fields on checks. They cover shape checks for account and check
 * numbers and the routing number checksum. They also convert account and check numbers to
 * digit-only text or to long, and split the on-us and auxiliary on-us fields into account and
 * check number through X9Lib.ParseAccount. GetCheckNum and GetAccount each run the full split and
 * keep one of its two outputs.
 */
using MelsaRia.Internal.Extensions;
using MelsaRia.X9Lib;
using System;

namespace MelsaRia.X9SQL.ICL
{
    public class X9Micr
    {
        public static bool IsValidAccount(string a)
        {
            return a.IsNaturalNumber();
        }
        public static bool IsValidCheckNum(string a)
        {
            return a.IsNaturalNumber();
        }
        /// <summary>
        /// Checks a 9-digit routing number with the 3-7-1 weighted sum, which must be a multiple of
        /// 10. With 011000015 the sum is 10, so it is valid.
        /// </summary>
        public static bool IsValidRT(string rn)
        {
            bool result = false;

            if (rn != null && rn.Length == 9 && rn.IsWholeNumber())
            {
                // Subtracting 48, the character code of '0', turns each digit character into its
                // value, so '7' gives 7.
                int d1 = rn[0] - 48;
                int d2 = rn[1] - 48;
                int d3 = rn[2] - 48;
                int d4 = rn[3] - 48;
                int d5 = rn[4] - 48;
                int d6 = rn[5] - 48;
                int d7 = rn[6] - 48;
                int d8 = rn[7] - 48;
                int d9 = rn[8] - 48;

                // Another trace: 021000021 gives 0+14+1+0+0+0+0+14+1 = 30, a multiple of 10, so it
                // is valid. A value that is null, not 9 characters long or not a whole number
                // gives false.
                if (((d1 * 3) + (d2 * 7) + (d3) + (d4 * 3) + (d5 * 7) + (d6) + (d7 * 3) + (d8 * 7) + (d9)) % 10 == 0)
                {
                    result = true;
                }
            }

            return result;
        }

        public static string GetIXCheckNumText(string v)
        {
            if (string.IsNullOrWhiteSpace(v)) { return null; }
            return v.RemoveNonNumerics();
        }

        public static string GetIXAccountNumText(string v)
        {
            if (string.IsNullOrWhiteSpace(v)) { return null; }
            // Non-digits are removed and the text is cut with Left(18); 18 digits always fit in a
            // long, whose largest value has 19 digits.
            return v.RemoveNonNumerics().Left(18);
        }

        public static long? GetIXAccountNum(string v)
        {
            long? result = null;
            try
            {
                var accountNum = GetIXAccountNumText(v);
                // Conversion errors, such as text with no digits left, are rethrown with the input
                // in the message.
                if (accountNum != null) result = Convert.ToInt64(accountNum);
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to get IXAccountNum from "+v, ex);
            }
            return result;
        }

        public static long? GetIXCheckNum(string v)
        {
            long? result = null;
            try
            {
                var checknum = GetIXCheckNumText(v);
                // The check number text has no length cap, so a long run of digits can overflow
                // here; the error is rethrown with the input.
                if (checknum != null) result = Convert.ToInt64(checknum);
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to get IXCheckNum from " + v, ex);
            }
            return result;
        }

        public static string GetCheckNum(string onUs, string auxOnUs, int maxlen)
        {
            string accountNumber;
            string checkNumber;
            X9Micr.GetAccountAndCheckNum(onUs, auxOnUs, out accountNumber, out checkNumber);
            // Only over-long check numbers are shortened, keeping the rightmost maxlen characters.
            if (checkNumber != null && checkNumber.Length > maxlen)
                checkNumber = checkNumber.Right(maxlen);
            return checkNumber;
        }

        public static string GetAccount(string onUs, string auxOnUs)
        {
            string txtAccountNumber;
            string txtCheckNumber;
            X9Micr.GetAccountAndCheckNum(onUs, auxOnUs, out txtAccountNumber, out txtCheckNumber);
            return txtAccountNumber;
        }

        public static void GetAccountAndCheckNum(string onUs, string auxOnUs, out string account, out string checknum)
        {
            IX9Lib x9Lib = new X9Lib.X9Lib();
            account = "";
            checknum = "";
            X9Result clr = X9Result.OCLR_NOIMPLEMENT;
            try
            {
                int checkPos;
                string aux;
                string chk;
                string acc;
                string trn;

                // The layout string is handed to X9Lib unchanged. Only an OCLR_OK result fills
                // account and checknum; otherwise both stay "".
                clr = x9Lib.ParseAccount("1-2-3/,13,2,0,0,0,0,1", auxOnUs, onUs, out aux, out chk, out acc, out trn, out checkPos);
                if (clr == X9Result.OCLR_OK)
                {
                    account = acc.Trim();
                    // A non-blank auxiliary on-us field is used as the check number; otherwise the
                    // trn output of the parse is used. A null auxOnUs throws here.
                    checknum = (auxOnUs.Trim().Length == 0 ? trn : auxOnUs).Trim();
                    if (string.IsNullOrEmpty(account) && onUs!=null && onUs.Length > 1)
                    {
                        // Fallback when the parser found no account: "12345/678" gives account
                        // "12345", and check number "678" if no check number was found yet.
                        var splits = onUs.Split('/');
                        if (splits.Length > 0)
                            account = splits[0];

                        if (string.IsNullOrEmpty(checknum) && splits.Length > 1)
                            checknum = splits[1].Trim();
                    }
                }
            }
            catch (Exception ex)
            {
                // Every failure surfaces as a plain Exception whose message carries the last
                // X9Result and the original error text.
                throw new Exception(string.Format("Error parsing OnUs and AuxOnUs for Account and Checknum. {0}. {1} ", clr, ex.Message));
            }
        }
    }
}
