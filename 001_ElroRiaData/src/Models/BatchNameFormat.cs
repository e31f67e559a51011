/*
 * Builds a batch name from FormatString by replacing time tokens with parts of the current time in
 * DisplayTimeZone and the tokens {C}, {X}, {U} and {F} with the naming code, section code, user
 * name and file name, then putting Prefix in front.
 */
using System;
using System.IO;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Models
{
    public class BatchNameFormat
    {
        public string NamingCode { get; set; }
        public TimeZoneInfo DisplayTimeZone { get; set; } = TimeZoneInfo.Local;
        public string UserName { get; set; }
        public string SectionCode { get; set; }
        public string FileName { get; set; }
        public string Prefix { get; set; }
        public string FormatString { get; set; } = "HHMMSS";
        public string BatchName
        {
            get
            {
                var batchName = FormatString;
                // On any exception the error is logged and the name is returned as far as it got,
                // without the prefix and without filtering.
                try
                {
                    // The time is read once, so every token reflects the same instant.
                    var now = DateTimeEx.NowInTimeZone(DisplayTimeZone);

                    // Longer tokens are replaced before the shorter ones they contain, so "HHMMSS"
                    // becomes the full time rather than being split by "HH" and "MM"; for example
                    // "HHMM" at 09:41 gives "0941". Uppercase "MM" on its own is the month and
                    // lowercase "mm" is minutes.
                    batchName = batchName.Replace("YYYY", now.ToString("yyyy"));
                    batchName = batchName.Replace("YYMMDD", now.ToString("yyMMdd"));
                    batchName = batchName.Replace("HHMMSS", now.ToString("HHmmss"));
                    batchName = batchName.Replace("SSMMHH", now.ToString("ssmmHH"));
                    batchName = batchName.Replace("HHMM", now.ToString("HHmm"));
                    batchName = batchName.Replace("MMSS", now.ToString("mmss"));
                    batchName = batchName.Replace("MM", now.ToString("MM"));
                    batchName = batchName.Replace("DD", now.ToString("dd"));
                    batchName = batchName.Replace("HH", now.ToString("HH"));
                    batchName = batchName.Replace("mm", now.ToString("mm"));
                    batchName = batchName.Replace("SS", now.ToString("ss"));
                    batchName = batchName.Replace("YY", now.ToString("yy"));
                    // The text fields are replaced after the time tokens, so letters such as "HH"
                    // in a user or section code are never read as time tokens; a null value
                    // removes its token.
                    batchName = batchName.Replace("{C}", NamingCode);
                    batchName = batchName.Replace("{X}", SectionCode);
                    batchName = batchName.Replace("{U}", UserName);
                    // Only the file name part is used, with no directory; a null FileName makes
                    // Path.GetFileName return null, and the token is removed.
                    batchName = batchName.Replace("{F}", Path.GetFileName(FileName));
                    // Prefix is filtered and cut together with the expanded text, so its
                    // characters are held to the same rules.
                    return (Prefix + batchName).RemoveSpecialCharacters().Left(150);
                }
                catch (Exception ex)
                {
                    Logger.LogSimpleError(ex, "Error formatting batch name. " + batchName);
                    return batchName;
                }
            }
        }
    }
}
