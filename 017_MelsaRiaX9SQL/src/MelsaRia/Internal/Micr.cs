using System;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.Internal
{
    /// <summary>
    /// One check's MICR line with its parsed fields and image-quality flags.
    /// </summary>
    public class Micr
    {
        public string MicrLine;
        public string AuxOnUs;
        public string OnUs;
        public bool ImagesOK;
        public bool MicrOK;
        public Int32 MicrConfidence;
        public bool ImagesTooDark;
        public bool ImagesTooLight;
        public Int32 ImageNotSize;
        public bool FrontMissing;
        public string Account;
        public string Epc;
        public string Routing;
        public string CheckNumber;
        public double Amount;

        /// <summary>
        /// CheckNumber and the string codeline fields stay null until they are set.
        /// </summary>
        public Micr()
        {
            Account = "";
            Amount = 0;
            Epc = "";
            Routing = "";
        }


        public static bool IsValidAccount(string a)
        {
            return a.IsNaturalNumber();
        }

        public static bool IsValidCheckNum(string a)
        {
            return a.IsNaturalNumber();
        }

        /// <summary>
        /// Checks is the routing transit number is valid based on ABA formula:
        /// digits weighted 3-7-1 are summed and the sum must be a multiple of 10.
        /// </summary>
        /// <param name="rn">user input ABA routing number</param>
        /// <returns>true if valid and vise verse</returns>

        public static bool IsValidRT(string rn)
        {
            bool result = false;

            if (rn != null)
            {
                if (rn.Length == 9 && rn.IsWholeNumber())
                {
                    int sum = ((rn[0] - '0') * 3 + (rn[1] - '0') * 7 + (rn[2] - '0') + (rn[3] - '0') * 3 + (rn[4] - '0') * 7 + (rn[5] - '0') + (rn[6] - '0') * 3 + (rn[7] - '0') * 7 + (rn[8] - '0'));

                    if (sum % 10 == 0)
                    {
                        result = true;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// For use by IX when validating
        /// </summary>
        public static bool IsRoutingNumberValid(string routingNumber)
        {
            if (string.IsNullOrWhiteSpace(routingNumber))
            {
                return false;
            }
            if (routingNumber.Length != 9)
            {
                return false;
            }
            if (!routingNumber.IsNumeric())
            {
                return false;
            }

            var sum = (int.Parse(routingNumber[0].ToString()) * 3) +
                      (int.Parse(routingNumber[1].ToString()) * 7) +
                      (int.Parse(routingNumber[2].ToString())) +
                      (int.Parse(routingNumber[3].ToString()) * 3) +
                      (int.Parse(routingNumber[4].ToString()) * 7) +
                      (int.Parse(routingNumber[5].ToString())) +
                      (int.Parse(routingNumber[6].ToString()) * 3) +
                      (int.Parse(routingNumber[7].ToString()) * 7);
            int checkDigit;
            if (sum % 10 != 0)
            {
                    // Example: a weighted sum of 47 gives 10 - 7 = 3, so the ninth digit must be
                    // 3.
                    checkDigit = 10 - (sum % 10);
            }
            else { checkDigit = 0; }

            if (checkDigit != int.Parse(routingNumber[8].ToString())) { return false; } //Bad

            return true;
        }

        /// <summary>
        /// This will clean up the value by removing everything that doesn't look like a number, then
        /// it will return the remaining digits as text
        /// If the value is empty or whitespace, it will return NULL
        /// </summary>
        public static string GetIXCheckNumText(string v)
        {
            // Whitespace gives null, but text with no digits gives an empty string.
            if (string.IsNullOrWhiteSpace(v)) { return null; }
            //first, clean it. remove all non-numerics
            v = v.RemoveNonNumerics();
            return v;
        }
        /// <summary>
        /// This will clean up the value by removing everything that doesn't look like a number, then
        /// it will return the remaining digits as text, cut to 18 characters
        /// If the value is empty or whitespace, it will return NULL
        /// </summary>
        public static string GetIXAccountNumText(string v)
        {
            if (string.IsNullOrWhiteSpace(v)) { return null; }
            //first, clean it. remove all non-numerics
            v = v.RemoveNonNumerics();

            //account num can only be 18 chars..THIS IS SET IN THE DATABASE, SO dont increase this number.
            v = v.Left(18);
            return v;
        }

        /// <summary>
        /// This will clean up the value by removing everything that doesn't look like a number, then
        /// it will return a nullable INT64
        /// If the value ends up empty or just contains junk, it will return NULL
        /// </summary>
        public static Int64? GetIXAccountNum(string v)
        {
            Int64? r = null;
            try
            {
                var s = GetIXAccountNumText(v);
                // An empty string left after cleaning gives null.
                if (!string.IsNullOrEmpty(s)) { r = Convert.ToInt64(s); }
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to get IXAccountNum from " + v, ex);
            }

            return r;
        }

        /// <summary>
        /// This will clean up the value by removing everything that doesn't look like a number, then
        /// it will return a nullable INT64
        /// If the value ends up empty or just contains junk, it will return NULL
        /// </summary>
        public static Int64? GetIXCheckNum(string v)
        {
            Int64? r = null;
            try
            {
                var s = GetIXCheckNumText(v);
                // A check number longer than 19 digits overflows Int64 and is rethrown wrapped.
                if (!string.IsNullOrEmpty(s)) { r = Convert.ToInt64(s); }
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to get IXCheckNum from " + v, ex);
            }

            return r;
        }
        /// <summary>
        /// Removes A and turns B and C into "*" and D into "-". Then slashes and whitespace are
        /// trimmed from the ends only.
        /// </summary>
        public static string ReplaceABCDs(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return value;
            }
            return value.Replace("A", string.Empty)
                .Replace('C', '*')
                .Replace('B', '*')
                .Replace('D', '-')
                .Trim('/')
                .Trim();
        }



    }
}
