using System;
using System.Linq;

namespace ElroRia.Data.Types
{
    using MelsaRia.Tools;

    /// <summary>
    /// This class is to create the Description for a flaged value.
    /// </summary>
    public static class AmountFocusExtensions
    {
        /// <summary>
        /// Builds a comma separated list of the descriptions of set flags, ending with ". ", e.g.
        /// two flags give "A,B. ".
        /// </summary>
        public static string Description(this AmountFocus amountFocus)
        {
            string returnValue = string.Empty;

            // The zero value is returned as its name and gets no trailing period.
            if (amountFocus == AmountFocus.Passed)
            {
                return amountFocus.ToString();
            }
            else
            {
                int len = 0;
                //  Strip out any zero-valued flags.
                var amountFocusFlags = Enum.GetValues(typeof(AmountFocus)).Cast<AmountFocus>().Distinct();
                foreach (AmountFocus amountFocusFlag in amountFocusFlags)
                {
                    // The zero value is skipped because HasFlag is true for a zero-valued flag on every
                    // value.
                    if (amountFocusFlag != AmountFocus.Passed)
                    {
                        if (amountFocus.HasFlag(amountFocusFlag))
                        {
                            returnValue = $"{returnValue}{(len > 0 ? "," : "")}{EnumHelper.GetEnumValueDescription(amountFocusFlag, typeof(AmountFocus))}";
                            len++;
                        }
                    }
                }
                if (len > 0)
                {
                    returnValue = $"{returnValue}. ";
                }
            }
            return returnValue;
        }
    }
}
