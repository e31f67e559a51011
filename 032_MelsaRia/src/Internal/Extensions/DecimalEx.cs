using System.Globalization;

namespace MelsaRia.Internal.Extensions
{
    public static class DecimalEx
    {
        /// <summary>
        /// Dollar amount with thousands separators, with or without the $ sign; na when there is no value.
        /// </summary>
        public static string ToMoney(this decimal? value, string na, bool showSymbol)
        {
            if (value == null)
                return na;
            return value.Value.ToString(showSymbol ? "C" : "N", CultureInfo.GetCultureInfo("en-US"));
        }
    }
}
