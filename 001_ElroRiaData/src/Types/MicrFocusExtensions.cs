/*
 * Turns a MicrFocus value into readable text. None returns "None". For any other value, each
 * non-None member whose bits are all set in it adds its EnumHelper description, joined by commas
 * and ended with ". ". Two matches give "descA,descB. ", and a value that matches no member gives
 * an empty string.
 */
using MelsaRia.Tools;
using System;
using System.Linq;

namespace ElroRia.Data.Types
{
    public static class MicrFocusExtensions
    {
        /// <summary>
        /// The value of the enum with the humanized description added at the end, separated with a '.'
        /// </summary>
        public static string Description(this MicrFocus micrFocus)
        {
            string humanized = string.Empty;

            if (micrFocus == MicrFocus.None)
            {
                return micrFocus.ToString();
            }

            int count = 0;
            foreach (MicrFocus incomingMicrFocus in Enum.GetValues(typeof(MicrFocus)).Cast<MicrFocus>().Distinct())
            {
                if (incomingMicrFocus != MicrFocus.None && micrFocus.HasFlag(incomingMicrFocus))
                {
                    humanized = $"{humanized}{(count > 0 ? "," : "")}{EnumHelper.GetEnumValueDescription(incomingMicrFocus, typeof(MicrFocus))}";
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
