/*
 * Validates and extracts numbers from check MICR fields: the routing number checksum, digit-only
 * account and check number text and their long values, and splitting the on-us fields into account
 * and check number. The split goes through the X9Lib parser with a fixed format string and falls
 * back to cutting the on-us text at '/'. The other helpers are independent static checks and
 * conversions.
 */
using MelsaRia.Internal.Extensions;
using MelsaRia.X9Lib;

namespace MelsaRia.X9SQL.ICL
{
    public class X9Micr
    {
        /// <summary>
        /// Both validators run the same natural-number test, so they accept exactly the same
        /// strings.
        /// </summary>
        public static bool IsValidAccount(string a)
        {
            return MelsaRia.Internal.Extensions.StringEx.IsNaturalNumber(a);
        }

        public static bool IsValidCheckNum(string a)
        {
            return MelsaRia.Internal.Extensions.StringEx.IsNaturalNumber(a);
        }

        /// <summary>
        /// Weighted 3-7-1 checksum over nine digits; valid when the sum is a multiple of ten.
        /// </summary>
        public static bool IsValidRT(string rn)
        {
            bool s = false;
            // Null, wrong-length or non-digit input returns false without throwing. Example:
            // 123456780 sums to 3+14+3+12+35+6+21+56+0 = 150, a multiple of ten, so it passes.
            if (rn != null && rn.Length == 9 && rn.IsWholeNumber())
            {
                int mod = (rn[0] - '0') * 3 +
                     (rn[1] - '0') * 7 +
                     (rn[2] - '0') +
                     (rn[3] - '0') * 3 +
                     (rn[4] - '0') * 7 +
                     (rn[5] - '0') +
                     (rn[6] - '0') * 3 +
                     (rn[7] - '0') * 7 +
                     (rn[8] - '0');
                if ((mod % 10) == 0)
                    s = true;
            }
            return s;
        }

        public static string GetIXCheckNumText(string v)
        {
            // Null or whitespace gives null; otherwise only the output of RemoveNonNumerics is
            // returned, with no length limit.
            if (string.IsNullOrWhiteSpace(v))
                return null;
            return MelsaRia.Internal.Extensions.StringEx.RemoveNonNumerics(v);
        }

        public static string GetIXAccountNumText(string v)
        {
            if (string.IsNullOrWhiteSpace(v))
                return null;
            // Capped at 18 characters, and any 18-digit number fits in a long, so GetIXAccountNum
            // cannot overflow.
            return MelsaRia.Internal.Extensions.StringEx.RemoveNonNumerics(v).Left(18);
        }

        public static long? GetIXAccountNum(string v)
        {
            long? r = null;
            // If the text left is empty, Convert.ToInt64 throws; the error is rethrown with the
            // input in its message, and a null result means the input was blank.
            try
            {
                string s = GetIXAccountNumText(v);
                if (s != null)
                    r = System.Convert.ToInt64(s);
            }
            catch (System.Exception ex)
            {
                throw new System.Exception($"Unable to get IXAccountNum from {v}", ex);
            }
            return r;
        }

        public static long? GetIXCheckNum(string v)
        {
            long? r = null;
            // Unlike the account number, the text is not length-capped, so digit strings beyond
            // the long range also throw here and are rethrown with the input in the message.
            try
            {
                string s = GetIXCheckNumText(v);
                if (s != null)
                    r = System.Convert.ToInt64(s);
            }
            catch (System.Exception ex)
            {
                throw new System.Exception($"Unable to get IXCheckNum from {v}", ex);
            }
            return r;
        }

        public static string GetCheckNum(string onUs, string auxOnUs, int maxlen)
        {
            GetAccountAndCheckNum(onUs, auxOnUs, out var account, out var checknum);
            // Keeps the rightmost maxlen characters, e.g. 0012345 with maxlen 4 gives 2345.
            if (checknum != null && checknum.Length > maxlen)
                checknum = checknum.Right(maxlen);
            return checknum;
        }

        public static string GetAccount(string onUs, string auxOnUs)
        {
            GetAccountAndCheckNum(onUs, auxOnUs, out var account, out var _);
            return account;
        }

        public static void GetAccountAndCheckNum(string onUs, string auxOnUs, out string account, out string checknum)
        {
            // Both outputs start empty, so a parse result other than OK leaves them as empty
            // strings.
            MelsaRia.X9Lib.IX9Lib x9 = new MelsaRia.X9Lib.X9Lib();
            account = "";
            checknum = "";
            X9Result er = X9Result.Error;

            try
            {
                er = x9.ParseAccount(
                        "1-2-3/,13,2,0,0,0,0,1",
                        auxOnUs, onUs,
                        out var otherOutput,
                        out var xMicrAccountValidation,
                        out var fAccountNumberParsed,
                        out var fTransitNumberParsed,
                        out var fOnUsVerificationDigit);
                if (er == X9Result.OK)
                {
                    account = fAccountNumberParsed.Trim();
                    // A non-blank auxiliary on-us value becomes the check number; otherwise the
                    // parser's transit field is used. A null auxOnUs makes Trim throw, which ends
                    // in the rethrow below.
                    checknum = ((auxOnUs.Trim().Length == 0) ? fTransitNumberParsed : auxOnUs).Trim();
                    // Fallback when the parser finds no account: onUs 12345/678 gives account
                    // 12345 and, if still empty, check number 678; the account part is not
                    // trimmed.
                    if (string.IsNullOrEmpty(account) && onUs != null && onUs.Length > 1)
                    {
                        string[] x = onUs.Split('/');
                        if (x.Length > 0)
                            account = x[0];
                        if (string.IsNullOrEmpty(checknum) && x.Length > 1)
                            checknum = x[1].Trim();
                    }
                }
            }
            catch (System.Exception ex)
            {
                // The message carries the parse result at the time of failure and the original
                // message; er is still Error if ParseAccount itself threw.
                throw new System.Exception(string.Format("Error parsing OnUs and AuxOnUs for Account and Checknum. {0}. {1} ", er, ex.Message));
            }
        }
    }
}
