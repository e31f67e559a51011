/*
 * Turns an ErrorFocus value into readable text. None returns "None". For any other value, each
 * non-None member whose bits are all set adds the text EnumHelper.GetEnumValueDescription gives
 * for it, joined by commas and ended with ". ". Two matching members give "descA,descB. ", and a
 * value that matches no member gives an empty string.
 */
using MelsaRia.Tools;
using System;
using System.Linq;

namespace ElroRia.Data.Types
{
    public static class ErrorFocusExtensions
        {
        /// <summary>
        /// The value of the enum with the humanized description added at the end, separated with a '.'
        /// </summary>
        public static string Description(this ErrorFocus errorFocus)
        {
            string humanized = string.Empty;

            if (errorFocus == ErrorFocus.None)
            {
                return errorFocus.ToString();
            }

            int count = 0;
            foreach (ErrorFocus incomingErrorFocus in Enum.GetValues(typeof(ErrorFocus)).Cast<ErrorFocus>().Distinct())
            {
                if (incomingErrorFocus != ErrorFocus.None && errorFocus.HasFlag(incomingErrorFocus))
                {
                    humanized = $"{humanized}{(count > 0 ? "," : "")}{EnumHelper.GetEnumValueDescription(incomingErrorFocus, typeof(ErrorFocus))}";
                    count++;
                }
            }

            if (count > 0)
            {
                humanized = $"{humanized}. ";
            }

            return humanized;
        }
    }
}
