using System;

namespace MelsaRia.Internal.Extensions
{
    public static class TimeSpanEx
    {
        /// <summary>
        /// "mm:ss", with hours ("hh:mm:ss") and days ("d:hh:mm:ss") put in front only when there are any.
        /// </summary>
        public static string DDHHMMSS(this TimeSpan ts)
        {
            if (ts.Days > 0)
                return $"{ts.Days}:{ts.Hours:00}:{ts.Minutes:00}:{ts.Seconds:00}";
            if (ts.Hours > 0)
                return $"{ts.Hours:00}:{ts.Minutes:00}:{ts.Seconds:00}";
            return $"{ts.Minutes:00}:{ts.Seconds:00}";
        }
    }
}
