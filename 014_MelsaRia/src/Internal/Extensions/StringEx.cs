/*
 * Static extension helpers for strings and objects: slicing, filtering and padding text,
 * converting text to numbers, booleans and dates, checking formats with regexes or library
 * parsers, formatting for display, and small CSV, path and currency helpers. The methods share no
 * state, and a few build on one another: TrimVersion calls TrimEnd, which uses Right and Left, and
 * ToDateTime falls back to ToDateTimeOrNull. Null handling varies by method: many return null for
 * null, while others return a default, an empty string or the input unchanged. The numeric
 * converters use TryParse, so bad text becomes zero or null, while the date converters wrap parse
 * failures in a new exception.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Policy;
using System.Text;
using System.Text.RegularExpressions;

namespace MelsaRia.Internal.Extensions
{
    public static class StringEx
    {
        /// <summary>
        /// Chooses what ToInteger returns for null or empty input: Zero gives 0 and NegOne gives
        /// -1; text that fails to parse gives 0 either way.
        /// </summary>
        public enum EIntNull
        {
            Zero,
            NegOne
        }

        public static bool IsTrue(this string s)
        {
            // Only "1" or a case-insensitive "true" count; "yes" or " true" give false.
            return s == "1" || s.ToUpper() == "TRUE";
        }

        public static string Left(this string s, int count)
        {
            if (s == null)
            {
                return null;
            }

            // A count at or beyond the length returns the whole string rather than throwing.
            if (s.Length <= count)
            {
                return s;
            }

            return s.Substring(0, count);
        }

        /// <summary>
        /// Counts spaces rather than words and stops at the count-th space, so "a b c" with 2 gives
        /// "a b" and a count of 0 gives "".
        /// </summary>
        public static string LeftWords(this string s, int count)
        {
            if (s == null)
            {
                return null;
            }

            var result = new StringBuilder();
            var wordCount = 0;

            foreach (var ch in s)
            {
                if (ch == ' ')
                {
                    wordCount++;
                }

                if (wordCount >= count)
                {
                    break;
                }

                result.Append(ch);
            }

            return result.ToString();
        }

        public static string Right(this string s, int count)
        {
            if (s == null)
            {
                return null;
            }

            // The count must not exceed the length, because Substring is called without the
            // clamping that Left does.
            return s.Substring(s.Length - count, count);
        }

        public static string Mid(this string s, int index, int count)
        {
            if (s == null)
            {
                return null;
            }

            // Index and count follow Substring's bounds exactly; there is no clamping.
            return s.Substring(index, count);
        }

        public static string RemoveNonNumerics(this string s)
        {
            if (s == null)
            {
                return null;
            }

            var sb = new StringBuilder();
            foreach (var c in s)
            {
                // Only ASCII 0-9 are kept; compare RemoveNonNumeric, which uses char.IsDigit.
                if (c >= '0' && c <= '9')
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }

        public static string ReplaceNumerics(this string s, char cReplace)
        {
            if (s == null)
            {
                return null;
            }

            var sb = new StringBuilder();
            foreach (var c in s)
            {
                if (c >= '0' && c <= '9')
                {
                    sb.Append(cReplace);
                }
                else
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }

        public static string FromChars(char[] chars)
        {
            if (chars == null)
            {
                return null;
            }

            var sb = new StringBuilder();
            foreach (var c in chars)
            {
                // Stops at the first NUL, so {'a','b','\0','c'} gives "ab", as with a fixed-size,
                // zero-terminated buffer.
                if (c == 0)
                {
                    break;
                }

                sb.Append(c);
            }

            return sb.ToString();
        }

        public static string RemoveLeadingZeros(this string s)
        {
            return RemoveLeadingCharacters(s, '0');
        }
        public static string RemoveLeadingCharacters(this string s, char leadingChar)
        {
            if (s == null)
            {
                return null;
            }

            var sb = new StringBuilder();
            // Stays true only until the first character that differs, so "00120" gives "120" and
            // "000" gives "".
            var peek = true;
            foreach (var c in s)
            {
                if (c == leadingChar && peek)
                {
                    continue;
                }

                peek = false;
                sb.Append(c);
            }

            return sb.ToString();
        }

        public static string RemoveBadWebChars(this string s)
        {
            if (s == null)
            {
                // Unlike most helpers here, null yields an empty string, not null.
                return string.Empty;
            }

            // Don't do the replace if we're looking
            // at the CommandTimeout key since it could be
            // modifying the value 
            // https://support.microsoft.com/en-us/help/919891/error-message-when-you-run-an-sql-application-in-sql-server-timeout-e
            if (s.StartsWith("CommandTimeoutSecs"))
            {
                return s;
            }

            // Escapes angle brackets as text tokens, so "a<b" becomes "a_LT_b".
            s = s.Replace(">", "_GT_").Replace("<", "_LT_");
            return s;
        }

        public static string RemoveDomain(this string s)
        {
            if (s == null)
            {
                return null;
            }

            // Keeps the text after the last directory separator, so on Windows "DOM\name" gives
            // "name".
            return Path.GetFileName(s);
        }

        // Replaces CR, LF, TAB with linear space (single)
        public static string Strip(this string s)
        {
            var result = new StringBuilder();
            char? lastChar = null;
            foreach (var ch in s)
            {
                char? curChar = ch;
                // Each tab, newline or carriage return is first mapped to a space, so that the run
                // check below also collapses mixed whitespace: "a\r\n\tb" becomes "a b".
                if (curChar is '\t' or '\n' or '\r')
                {
                    curChar = ' ';
                }
                // Skips a space only when the previously appended character was also a space, so
                // runs of any length shrink to one.
                if (curChar == ' ' && curChar == lastChar)
                {
                    continue;
                }
                result.Append(curChar);
                lastChar = curChar;
            }
            return result.ToString();
        }

        // Replaces specific chars in a string with space
        public static string Strip(this string s, char[] chars)
        {
            // Every matching character becomes one space with no collapsing, so the output keeps
            // the input's length.
            var result = new StringBuilder();
            char? curChar = 'a';
            foreach (var ch in s)
            {
                curChar = ch;
                foreach (var c in chars)
                {
                    if (ch == c)
                    {
                        curChar = ' ';
                        break;
                    }
                }

                result.Append(curChar);
            }

            return result.ToString();
        }

        public static string StripAndPad(this string s, char[] chars, int len)
        {
            var result = new StringBuilder();
            char? curChar = 'a';
            foreach (var ch in s)
            {
                curChar = ch;
                foreach (var c in chars)
                {
                    if (ch == c)
                    {
                        curChar = ' ';
                        break;
                    }
                }

                result.Append(curChar);
            }

            // Pads with spaces up to len but never shortens a longer result.
            for (var i = result.Length; i < len; i++)
            {
                result.Append(' ');
            }

            return result.ToString();
        }

        public static string TrimAndPadLeft(this string s, int len, char paddingChar, char[] trimmingChars)
        {
            // PadLeft leaves strings already at or over len unchanged, so this never truncates.
            return s.Trim(trimmingChars).PadLeft(len, paddingChar);
        }

        public static string TrimAndPadLeft(this string s, int len, char paddingChar)
        {
            // By default only spaces are trimmed, not tabs or newlines.
            return s.TrimAndPadLeft(len, paddingChar, new[] { ' ' });
        }

        public static string TrimEnd(this string s, string sTrimIfExists)
        {
            if (s == null || sTrimIfExists == null)
            {
                return s;
            }

            var trimLen = sTrimIfExists.Length;
            // The input must be strictly longer than the suffix, so ".0" stays ".0" while "1.0"
            // becomes "1".
            if (s.Length > trimLen && Right(s, trimLen) == sTrimIfExists)
            {
                return Left(s, s.Length - trimLen);
            }
            return s;
        }

        public static string TrimVersion(this string s)
        {
            if (s == null)
            {
                return s;
            }

            return CountChar(s, '.') <= 2 ? s : TrimEnd(s, ".0");
        }

        public static int CountChar(this string s, char cToCount)
        {
            if (s == null)
            {
                return 0;
            }

            var count = 0;
            foreach (var currentChar in s)
            {
                if (currentChar == cToCount)
                {
                    count++;
                }
            }
            return count;
        }

        public static int ToInteger(this string s)
        {
            return s.ToInteger(EIntNull.Zero);
        }

        public static int ToInteger(this string s, EIntNull e)
        {
            if (string.IsNullOrEmpty(s))
            {
                switch (e)
                {
                    case EIntNull.Zero:
                        return 0;
                    case EIntNull.NegOne:
                    default:
                        return -1;
                }
            }

            var result = 0;
            // TryParse leaves result at 0 on failure, so "abc" gives 0 even when NegOne was
            // requested.
            int.TryParse(s, out result);
            return result;
        }

        public static int? ToIntegerOrNull(this string value)
        {
            int intResult;

            if (int.TryParse(value, out intResult))
            {
                return intResult;
            }

            return null;
        }

        public static double ToDouble(this string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return 0.0;
            }

            var result = 0.0;
            double.TryParse(s, out result);
            return result;
        }

        public static decimal? ToDecimal(this string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return null;
            }

            decimal result;

            // Text that fails to parse yields 0, not null; only null or empty input gives null.
            // ToDecimalOrNull returns null in both cases.
            decimal.TryParse(s, out result);
            return result;
        }

        public static decimal? ToDecimalOrNull(this string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return null;
            }

            decimal result;

            if (!decimal.TryParse(s, out result))
            {
                return null;
            }
            return result;
        }

        public static long ToLong(this string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return 0;
            }

            long result;
            // Unparsable or out-of-range text gives 0.
            long.TryParse(s, out result);
            return result;
        }

        public static long? ToLongOrNull(this string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return null;
            }

            long result = 0;
            if (!long.TryParse(s, out result))
            {
                return null;
            }
            return result;
        }

        public static bool ToBool(this string s, bool defaultValue = default)
        {
            var result = defaultValue;
            if (string.IsNullOrEmpty(s))
            {
                return result;
            }

            try
            {
                // bool.TryParse accepts only "true" or "false" in any case, so "1" falls back to
                // defaultValue, unlike IsTrue.
                if (!bool.TryParse(s, out result))
                {
                    result = defaultValue;
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Error converting {s} to bool", ex);
            }

            return result;
        }

        public static bool? ToBoolOrNull(this string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return null;
            }

            bool result;

            try
            {
                // Unrecognized text, including "1" or "yes", gives null rather than false.
                if (!bool.TryParse(s, out result))
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Error converting {s} to bool", ex);
            }

            return result;
        }

        public static DateTime? ToDateTimeOrNull(this string s, bool isCanadian = false)
        {
            DateTime? result;
            try
            {
                if (string.IsNullOrEmpty(s))
                {
                    return null;
                }

                if (isCanadian)
                {
                    // Reads the date with the en-CA culture's conventions instead of the current
                    // culture's.
                    result = DateTime.Parse(s, new CultureInfo("en-CA", false));
                }
                else
                {
                    result = DateTime.Parse(s);
                }
            }
            catch (Exception ex)
            {
                // Text that cannot be parsed throws, despite the OrNull name; only null or empty
                // input returns null.
                throw new Exception("Unable to parse date from " + s, ex);
            }

            return result;
        }
        public static bool IsInteger(this string s)
        {
            // Accepts an optional leading minus and no other sign or spaces: "-12" and "12" match,
            // "+12", "1.0" and "" do not. No range check is made.
            const string pattern = @"^-[0-9]+$|^[0-9]+$";
            // A new regex is built on every call, and the 100 ms timeout bounds the match time.
            var validInteger = new Regex(pattern, RegexOptions.None, TimeSpan.FromMilliseconds(100));

            return validInteger.Match(s).Success;
        }

        public static bool IsWholeNumber(this string s)
        {
            const string pattern = @"^[0-9]+$";
            var wholeNumber = new Regex(pattern, RegexOptions.None, TimeSpan.FromMilliseconds(100));

            return wholeNumber.Match(s).Success;
        }

        public static bool IsNaturalNumber(this string s)
        {
            // "007" passes and "000" fails, because the zeros check rejects all-zero strings.
            return s.IsWholeNumber() && !s.IsEmptyBlankOrZeros();
        }

        // checks for null, or 00000000000, whether with or without spaces.
        public static bool IsEmptyBlankOrZeros(this string s)
        {
            if (s == null)
            {
                return true;
            }

            // Needs at least one character, so "" gives false, while "0 0" and "   " give true.
            const string pattern = @"^[ 0]+$";
            var emptyBlankOrZeros = new Regex(pattern, RegexOptions.None, TimeSpan.FromMilliseconds(100));

            return emptyBlankOrZeros.Match(s).Success;
        }

        public static string InsertSpacesBeforeCaps(this string s)
        {
            var result = new StringBuilder();
            var count = 0;
            var prevChar = ' ';
            foreach (var currentChar in s)
            {
                // A space goes only where a lowercase letter or other non-capital is followed by a
                // capital, so runs of capitals stay together: "myURL" becomes "my URL" and
                // "ABCDef" is unchanged.
                if (count > 0 && char.IsUpper(currentChar) && !char.IsUpper(prevChar))
                {
                    result.Append(" ");
                }

                result.Append(currentChar);
                prevChar = currentChar;
                count++;
            }
            return result.ToString();
        }

        public static string InsertSpacesAtInterval(this string s, int interval)
        {
            return s.InsertAtInterval(" ", interval);
        }

        public static string InsertAtInterval(this string s, string insertValue, int interval)
        {
            var result = new StringBuilder();
            var count = 0;
            var prevCount = 0;

            foreach (var c in s)
            {
                result.Append(c);
                // A value goes after every interval-th character, including the last one, so
                // "abcdef" with interval 3 gives "abc def " with a trailing space; an interval of
                // 1 or less inserts after every character.
                if (prevCount >= interval - 1)
                {
                    result.Append(insertValue);
                    prevCount = 0;
                }
                else
                {
                    prevCount++;
                }

                count++;
            }

            return result.ToString();
        }

        public static string AddQuotes(this string s)
        {
            return $"\"{s}\"";
        }

        public static DateTime ToDateTime(this string s, bool YYYYMMDDOnly)
        {
            var result = new DateTime();
            try
            {
                if (string.IsNullOrEmpty(s))
                {
                    return result;
                }

                // Eight characters are read as fixed year, month and day fields; any other length,
                // or the flag being false, goes to the general parser.
                if (YYYYMMDDOnly && s.Length == 8)
                {
                    // e.g. 20180103 Jan 3 2018

                    var year = Convert.ToInt32(s.Substring(0, 4));
                    var month = Convert.ToInt32(s.Substring(4, 2));
                    var day = Convert.ToInt32(s.Substring(6, 2));
                    result = new DateTime(year, month, day, 0, 0, 0);
                    // Only "00010101" builds a date equal to DateTime.MinValue, and that case is
                    // handed to the general parser instead.
                    if (result <= DateTime.MinValue)
                    {
                        result = s.ToDateTimeOrNull() ?? default;
                    }
                }
                else
                {
                    // Null from the parser becomes default(DateTime), the same value that empty
                    // input returns.
                    return s.ToDateTimeOrNull() ?? default;
                }
            }
            catch (Exception ex)
            {
                // Bad digits or an impossible date such as "20181340" end up here; the message
                // includes the input, or "empty" for null.
                throw new Exception("(StringEx.ConvertToDate) " + ex.Message + "   " + (s == null ? "empty" : s));
            }

            return result;
        }

        public static string DefaultIfEmpty(this string s, string na)
        {
            // Only null is replaced; an empty string is returned as is, unlike
            // DefaultIfNullOrEmpty.
            if (s == null)
            {
                return na;
            }

            return s;
        }

        public static string DefaultIfNullOrEmpty(this string s, string na)
        {
            if (string.IsNullOrEmpty(s))
            {
                return na;
            }

            return s;
        }

        public static bool NullCheckEquals(this string str1, string str2, bool bNullEqualsEmpty)
        {
            // When true, null and "" are treated alike, so null compared with "  " is equal after
            // trimming; when false, null equals only null.
            if (bNullEqualsEmpty)
            {
                if (str1 == null)
                {
                    str1 = "";
                }

                if (str2 == null)
                {
                    str2 = "";
                }
            }

            if (str1 == null && str2 == null)
            {
                return true;
            }

            if (str1 == null || str2 == null)
            {
                return false;
            }

            //Return answer
            return str1.Trim() == str2.Trim();
        }

        public static bool IsNullOrOnlySpaces(this string s)
        {
            if (s == null || s.Length == 0)
            {
                return true;
            }

            // Only the space character counts as blank, so a string of tabs returns false.
            var replace = s.Replace(" ", "");
            return string.IsNullOrEmpty(replace);
        }

        public static string ToDisplayString(this object obj)
        {
            if (obj == null)
            {
                return null;
            }

            var s = obj.ToString();

            var ret = string.Empty;
            var bPrevCharCap = false;

            if (s.IsNullOrOnlySpaces())
            {
                return null;
            }

            foreach (var c in s)
            {
                // A space is inserted before each run of ASCII capitals or '(' rather than before
                // each one, so "TotalAmount" becomes "Total Amount" and "OrderID(Old)" becomes
                // "Order ID(Old)".
                if (c is >= 'A' and <= 'Z' || c == '(')
                {
                    if (!bPrevCharCap)
                    {
                        ret += " ";
                    }

                    bPrevCharCap = true;
                }
                else
                {
                    bPrevCharCap = false;
                }

                ret += c;
            }
            // Trim removes the space added before a leading capital.
            return ret.Trim();
        }

        public static string SafeTrim(this string str)
        {
            // Null or space-only input is returned unchanged, so "   " stays "   " and is not
            // trimmed to "".
            if (IsNullOrOnlySpaces(str))
            {
                return str;
            }

            return str.Trim();
        }

        public static bool StartsWithLetter(this string s)
        {
            if (string.IsNullOrEmpty(s))
            {
                return false;
            }

            return char.IsLetter(s[0]);
        }

        public static string MicrSlashesAndDashes(this string value, bool trimSlashes = true, bool isRT = false)
        {
            if (value == null)
            {
                return value;
            }

            if (isRT)
            {
                // Remove A's
                value = value.Replace("A", string.Empty)
                   // Replace Cs and Bs with * symbols
                   .Replace('C', '*').Replace('B', '*')
                   // Replace Ds with - symbols
                   .Replace('D', '-');
            }
            else
            {
                // Remove A's
                value = value.Replace("A", "")
                   // Replace Cs with / symbols
                   .Replace('C', '/')
                   // Replace Ds with - symbols
                   .Replace('D', '-');
            }

            if (trimSlashes == false)
            {
                return value.Trim();
            }

            // The ends are cleared of '/' before whitespace is trimmed, so "A123C456D" in the
            // non-RT mode gives "123/456-".
            return value.Trim(new char[] { '/' }).Trim();
        }

        public static bool NullOrContains(this string s, string value)
        {
            // Returns true only when both are non-null and s contains value; a null on either side
            // gives false.
            return s != null && value != null && s.Contains(value);
        }

        public static string TruncateRight(this string value, int toSize)
        {
            if (value == null)
            {
                return value;
            }

            if (value.Length > toSize)
            {
                return value.Substring(0, toSize);
            }

            return value;
        }

        public static string TruncateLeft(this string value, int toSize)
        {
            if (value == null)
            {
                return value;
            }

            if (value.Length > toSize)
            {
                // Keeps the last toSize characters, so "abcdef" with 2 gives "ef"; TruncateRight
                // keeps the first ones.
                return value.Substring(value.Length - toSize);
            }

            return value;
        }

        // adds a suffix before the .extension to a filename
        // i.e. c:\foo\bar.txt --> AddSuffixToFilename("-1")  --> c:\foo\bar-1.txt
        public static string AddSuffixToFilename(this string filename, string suffix)
        {
            if (filename.IsNullOrOnlySpaces() || suffix.IsNullOrOnlySpaces())
            {
                return filename;
            }

            var folderName = Path.GetDirectoryName(filename);
            // A bare name such as "bar.txt" has no folder and is returned unchanged, with no
            // suffix added.
            if (string.IsNullOrEmpty(folderName))
            {
                return filename;
            }

            var codeFilename = Path.GetFileNameWithoutExtension(filename);
            var ext = Path.GetExtension(filename);
            var outXmlFile = Path.Combine(folderName, codeFilename + suffix + ext);
            return outXmlFile;
        }

        /// <summary>
        /// Capitalizes the first letter IF it is lower case.
        /// If it is null or empty returns s
        /// If letter is already uppper case, returns string unchanged
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        public static string CapitalizeFirstLetter(this string s)
        {
            if (s == null || s.Length == 0)
            {
                return s;
            }
            // ToUpper uses the current culture.
            var first = s[0].ToString().ToUpper();
            if (s.Length == 1)
            {
                return first;
            }

            return first + s.Substring(1);
        }

        public static string ToStringOrEmpty(this object value)
        {
            return value != null ? value.ToString() : "";
        }

        public static string ToStringOrNullIfEmpty(this object value)
        {
            if (value == null)
            {
                return null;
            }

            // Whitespace-only text is treated like null.
            return string.IsNullOrWhiteSpace(value.ToString()) ? null : value.ToString();
        }

        public static string RemoveSpecialCharacters(this string value)
        {
            StringBuilder sb = new StringBuilder();
            foreach (char c in value)
            {
                // Keeps only ASCII letters, digits, '.' and '_', so "a-b.c d" becomes "ab.c".
                if ((c >= '0' && c <= '9') || (c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || c == '.' || c == '_')
                {
                    sb.Append(c);
                }
            }
            return sb.ToString();
        }

        public static string RemoveNonNumeric(this string value)
        {
            // Null or whitespace input is returned as is, unlike RemoveNonNumerics, which returns
            // "" for "  ".
            if (string.IsNullOrWhiteSpace(value))
            {
                return value;
            }

            // char.IsDigit also accepts non-ASCII decimal digits, which RemoveNonNumerics drops.
            return new string(value.Where(p => char.IsDigit(p)).ToArray());
        }

        public static string Truncate(this string value, int maxLength)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }
            return value.Length <= maxLength ? value : value.Substring(0, maxLength);
        }

        public static bool IsNumeric(this string value)
        {
            int result;
            // Only text that fits in an int passes, so "3.5" and "99999999999" are false.
            return int.TryParse(value, out result);
        }

        /// <summary>
        /// Appends one comma-separated field to sb; first skips the leading comma and last ends the
        /// row with a newline.
        /// </summary>
        public static void AppendEscapedValue(this string value, StringBuilder sb, bool first = false, bool last = false)
        {
            // get rid of any commas in value... must escape them
            if (value.Contains(","))
            {
                // The value is wrapped in quotes without doubling any quotes inside it.
                value = $"\"{value}\"";
            }

            if (!value.Contains("\\"))
            {
                if (!first)
                {
                    sb.Append(',');
                }
                sb.Append(value);

                if (last)
                {
                    sb.AppendLine();
                }

                return;
            }

            // escape any backslashes
            if (!first)
            {
                // Values with a backslash are quoted, and any quotes inside them are doubled
                // below, so a value already wrapped above gets its quotes doubled too.
                sb.Append(",\"");
            }
            else
            {
                sb.Append('\"');
            }

            sb.Append(value.Replace("\"", "\"\""));

            if (last)
            {
                sb.AppendLine("\"");
            }
            else
            {
                sb.Append('\"');
            }
        }

        public static bool BothNullOrEmpty(this string value, string compareTo)
        {
            var result = false;
            // Whitespace counts as empty, so null and "  " give true.
            if (string.IsNullOrWhiteSpace(value) && string.IsNullOrWhiteSpace(compareTo))
            {
                result = true;
            }

            return result;
        }

        public static bool IsValidIPAddress(this string value)
        {
            var result = false;
            // Accepts any form that IPAddress.TryParse accepts, IPv4 or IPv6.
            if (System.Net.IPAddress.TryParse(value, out _))
            {
                result = true;
            }

            return result;
        }

        public static bool IsValidUrl(this string value)
        {
            // Only absolute http or https URIs pass; relative paths and other schemes such as ftp
            // fail.
            return (Uri.TryCreate(value, UriKind.Absolute, out var uriResult)
                && (uriResult.Scheme == Uri.UriSchemeHttp || uriResult.Scheme == Uri.UriSchemeHttps));
        }

        public static string ToCurrency(this string value)
        {
            try
            {
                // The input is read as hundredths: "12345" gives "123.45", and "5" gives ".05",
                // since '#' prints no leading zero.
                return string.Format("{0:#.00}", Convert.ToDecimal(value) / 100);
            }
            catch (Exception)
            {
                // Text that cannot be converted is returned unchanged.
                return value;
            }
        }

        public static bool ContainsValue(this string source, string value, StringComparison comparison = StringComparison.OrdinalIgnoreCase) =>
         source?.IndexOf(value, comparison) >= 0;

        public static bool AreEqual(this string a, string b)
        {
            // Null and "" count as equal; otherwise the comparison is ordinal and case-sensitive.
            if (string.IsNullOrEmpty(a))
            {
                return string.IsNullOrEmpty(b);
            }
            return string.Equals(a, b);
        }

        public static string FolderOverride(string folder1, string folder2, string code, string codePlaceHolder = "{CODE}")
        {
            // A null code replaces the placeholder with "", so "a\{CODE}\b" becomes "a\\b" and the
            // double-backslash replace below turns it into "a\b".
            var value = code ?? "";
            // folder1 wins whenever it is non-empty; folder2 is used only as a fallback.
            if (!string.IsNullOrEmpty(folder1))
            {
                return folder1.Replace(codePlaceHolder, value).Replace("\\\\", "\\");
            }
            if (!string.IsNullOrEmpty(folder2))
            {
                return folder2.Replace(codePlaceHolder, value).Replace("\\\\", "\\");
            }
            // Both folders are empty here, so folder2's own null or "" is returned.
            return folder2;
        }
    }
}
