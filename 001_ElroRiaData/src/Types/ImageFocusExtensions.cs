/*
 * Turns an ImageFocus value into readable text. None returns "None". For any other value, each
 * non-None member whose bits are all set in it adds its EnumHelper description, joined by commas
 * and ended with ". ". Two matches give "descA,descB. ", and a value that matches no member gives
 * an empty string.
 */
using MelsaRia.Tools;
using System;
using System.Linq;

namespace ElroRia.Data.Types
{
    public static class ImageFocusExtensions
        {
        /// <summary>
        /// The value of the enum with the humanized description added at the end, separated with a '.'
        /// </summary>
        public static string Description(this ImageFocus imageFocus)
        {
            string humanized = string.Empty;

            if (imageFocus == ImageFocus.None)
            {
                return imageFocus.ToString();
            }

            int count = 0;
            foreach (ImageFocus incomingImageFocus in Enum.GetValues(typeof(ImageFocus)).Cast<ImageFocus>().Distinct())
            {
                if (incomingImageFocus != ImageFocus.None && imageFocus.HasFlag(incomingImageFocus))
                {
                    humanized = $"{humanized}{(count > 0 ? "," : "")}{EnumHelper.GetEnumValueDescription(incomingImageFocus, typeof(ImageFocus))}";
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
