/*
 * Maps category numbers to and from the text and button style names shown for them. Numbers 102 to
 * 104 are currency categories and 1 to 3 are deposit status indexes. ToCategoryName accepts both
 * kinds.
 */
using System;
using MelsaRia.IRDPrint;
using System.Web.Configuration;

namespace MelsaRia.X9SQL.Settings
{
    public static class X9Categories
    {
        private const string _Unknown = "Unknown";
        private const string _Canadian = "Canadian";
        private const string _US = "US";

        public static int Unknown { get { return 102; } }
        public static int CanadianDollar { get { return 103; } }
        public static int USDollar { get { return 104; } }

        public static int ReadyForDepositIndex { get { return 1; } }
        public static int DepositCompleteIndex { get { return 2; } }
        public static int InvalidForDepositIndex { get { return 3; } }

        /// <summary>
        /// Uses an exact, case-sensitive match: US gives 104, Canadian gives 103, and anything
        /// else, null included, gives 102.
        /// </summary>
        public static int ConvertFromButtonText(string category)
        {
            int r = Unknown;

            switch (category)
            {
                case _US:
                    r = USDollar;
                    break;
                case _Canadian:
                    r = X9Categories.CanadianDollar;
                    break;
                default:
                    r = Unknown;
                    break;
            }

            return r;
        }

        /// <summary>
        /// The inverse of ConvertFromButtonText; every number other than 104 and 103 maps to
        /// Unknown.
        /// </summary>
        public static string ConvertToButtonText(int category)
        {
            string r = "";

            if (category == X9Categories.USDollar)
                r = X9Categories._US;
            else if (category == X9Categories.CanadianDollar)
                r = X9Categories._Canadian;
            else
                r = X9Categories._Unknown;

            return r;
        }

        /// <summary>
        /// The style name for the category button; any number other than the two currency codes
        /// gets ButtonUnknown.
        /// </summary>
        public static string ConvertToButtonClass(int category)
        {
            string r = "";

            if (category == X9Categories.USDollar)
                r = "ButtonUS";
            else if (category == X9Categories.CanadianDollar)
                r = "ButtonCA";
            else
                r = "ButtonUnknown";

            return r;
        }

        /// <summary>
        /// Currency codes map to their names, and status indexes 1 and 2 map to In Process and
        /// Deposited. Index 3 and every other unmatched number give an empty string. The two ranges
        /// do not overlap, so at most one of the two checks sets r.
        /// </summary>
        public static String ToCategoryName(int category)
        {
            String r = "";

            if (category == X9Categories.USDollar)
                r = _US;
            else if (category == X9Categories.CanadianDollar)
                r = _Canadian;
            else if (category == X9Categories.Unknown)
                r = _Unknown;


            if (category == X9Categories.ReadyForDepositIndex)
                r = "In Process";
            else if (category == X9Categories.DepositCompleteIndex)
                r = "Deposited";

            return r;
        }
    }
}
