using System.IO;
using ElroRia.Data.Extensions;

namespace ElroRia.Data.Types
{
    /// <summary>
    /// An image format is derived from the end of the filename, that implies a really simple reliance on
    /// the file extension. 
    /// </summary>
    public class ImageFormatType
    {
        /// <summary>
        /// ImageFormatTypes come from the file extensions passed
        /// </summary>
        /// <param name="fileExtension"></param>
        /// <returns></returns>
        public static ImageFormatTypes FromFileExtension(string fileExtension)
        {
            // Checks run in order and the first match wins; anything else is Unsupported.
            if (fileExtension.IsTiffExtension())
            {
                return ImageFormatTypes.Tiff;
            }
            else if (fileExtension.IsPdfExtension())
            {
                return ImageFormatTypes.Pdf;
            }
            else if (fileExtension.IsJpgExtension())
            {
                return ImageFormatTypes.Jpg;
            }
            else if (fileExtension.IsImageExtensionMatch("png"))
            {
                return ImageFormatTypes.Png;
            }
            else if (fileExtension.IsImageExtensionMatch("bmp"))
            {
                return ImageFormatTypes.Bmp;
            }

            return ImageFormatTypes.Unsupported;
        }

        /// <summary>
        /// ImageFormatTypes come from the file extensions on the file name
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public static ImageFormatTypes FromFileName(string fileName)
        {
            // The extension keeps its dot, e.g. ".tif", so the extension helpers receive it
            // dotted.
            var fileExtension = Path.GetExtension(fileName);
            return FromFileExtension(fileExtension);
        }

        /// <summary>
        /// To a proper file extension with the '.' first
        /// </summary>
        /// <param name="imageFormatType"></param>
        /// <returns></returns>
        public static string FromImageFormatType(ImageFormatTypes imageFormatType)
        {
            // Uses the enum name as is, e.g. Tiff gives ".Tiff" and Unsupported gives
            // ".Unsupported".
            return $".{imageFormatType.ToString()}";
        }
    }
}
