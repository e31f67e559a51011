/*
 * Extension methods that fill date and time tokens in a string from the local clock, classify file
 * extensions, and swap a filename's extension. The extension checks strip every dot and compare in
 * upper case, so ".tif", "TIF" and "tiff" are treated alike; IsImageExtensionMatch builds on the
 * per-type checks, and ChangeToExtension relies on IsTiffExtension.
 */
using ElroRia.Data.Types;
using MelsaRia.Tools.Extensions;
using System;
using System.IO;

namespace ElroRia.Data.Extensions
{
    public static class StringExtensions
    {
        /// <summary>
        /// Replaces date/time tokens surrounded by % with the associated DateTime.Now value.  Replacement tokens include:
        ///     %DD -> Day of Month (DateTime.Now.ToString("dd"))
        ///     %MM -> Month (DateTime.Now.ToString("MM"))
        ///     %YYYY -> Year (4 digit) (DateTime.Now.ToString("yyyy"))
        ///     %YY -> Year (2 digit) DateTime.Now.ToString("yy")
        ///     %HH -> Hour (DateTime.Now.Hour.ToString("D2"))
        ///     %MI -> Minute (DateTime.Now.Minute.ToString("D2"))
        ///     %SS -> Second (DateTime.Now.Second.ToString("D2"))
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static string ReplaceDateTimeTokens(this string value)
        {
            // Null, empty and whitespace-only strings are returned unchanged.
            if (string.IsNullOrWhiteSpace(value))
            {
                return value;
            }

            if (value.ContainsValue("%DD", StringComparison.OrdinalIgnoreCase))
            {
                value = value.Replace("%DD", DateTime.Now.ToString("dd"));
            }

            if (value.ContainsValue("%MM", StringComparison.OrdinalIgnoreCase))
            {
                value = value.Replace("%MM", DateTime.Now.ToString("MM"));
            }

            if (value.ContainsValue("%YYYY", StringComparison.OrdinalIgnoreCase))
            {
                // %YYYY must be replaced before %YY; otherwise %YY would match its first half and
                // leave a stray "YY" after the two-digit year.
                value = value.Replace("%YYYY", DateTime.Now.ToString("yyyy"));
            }

            if (value.ContainsValue("%YY", StringComparison.OrdinalIgnoreCase))
            {
                value = value.Replace("%YY", DateTime.Now.ToString("yy"));
            }

            if (value.ContainsValue("%HH", StringComparison.OrdinalIgnoreCase))
            {
                // Hour is 0 to 23 and padded to two digits, so 7 becomes "07".
                value = value.Replace("%HH", DateTime.Now.Hour.ToString("D2"));
            }

            if (value.ContainsValue("%MI", StringComparison.OrdinalIgnoreCase))
            {
                value = value.Replace("%MI", DateTime.Now.Minute.ToString("D2"));
            }

            if (value.ContainsValue("%SS", StringComparison.OrdinalIgnoreCase))
            {
                value = value.Replace("%SS", DateTime.Now.Second.ToString("D2"));
            }

            return value;
        }

        public static bool IsTiffExtension(this string extension)
        {
            // A null extension throws here; every dot is removed, so ".tiff" becomes "TIFF".
            extension = extension.Replace(".", "").ToUpper();
            if (extension == "TIF" || extension == "TIFF")
            {
                return true;
            }
            return false;
        }

        public static bool IsJpgExtension(this string extension)
        {
            extension = extension.Replace(".", "").ToUpper();
            if (extension == "JPG" || extension == "JPEG")
            {
                return true;
            }
            return false;
        }

        public static bool IsPdfExtension(this string extension)
        {
            extension = extension.Replace(".", "").ToUpper();
            return extension == "PDF";
        }

        public static bool IsImageExtensionMatch(this string extension, string extensionToMatch)
        {
            bool match = false;
            extension = extension.Replace(".", "").ToUpper();
            extensionToMatch = extensionToMatch.Replace(".", "").ToUpper();
            // "MIXED" or a blank target accepts any extension that
            // ImageFilenames.IsValidImageExtension approves.
            if (extensionToMatch == "MIXED" || string.IsNullOrWhiteSpace(extensionToMatch))
            {
                // Assume mixed extension allows all valid image extensions.
                if (ImageFilenames.IsValidImageExtension(extension))
                {
                    match = true;
                }
                else
                {
                    match = false;
                }
            }
            else if (IsTiffExtension(extensionToMatch) && IsTiffExtension(extension))
            {
                match = true;
            }
            else if (IsJpgExtension(extensionToMatch) && IsJpgExtension(extension))
            {
                match = true;
            }
            else if (IsPdfExtension(extensionToMatch) && IsPdfExtension(extension))
            {
                match = true;
            }
            else
            {
                // Any other pair must be equal after normalizing, so ".png" matches "PNG" but not
                // "GIF".
                match = (extension == extensionToMatch);
            }

            return match;
        }

        /// <summary>
        /// Changes this filename to a .XXX extension set by the toExtension param provided
        /// unless this file is a .TIFF OR .TIF in which case the original filename is returned.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="toExtension"></param>
        /// <returns></returns>
        public static string ChangeToExtension(this string value, string toExtension)
        {
            try
            {
                // GetExtension returns an empty string for a name without an extension, which is
                // not TIFF, so ChangeExtension then adds one: "scan" with "pdf" becomes
                // "scan.pdf".
                string currentExtension = Path.GetExtension(value);
                if (!currentExtension.IsTiffExtension())
                {
                    return Path.ChangeExtension(value, toExtension);
                }
                else
                {
                    return value;
                }
            }
            catch (Exception)
            {
                // Any exception, including the one raised for a null value, returns the input
                // unchanged.
                return value;
            }
        }
    }
}
