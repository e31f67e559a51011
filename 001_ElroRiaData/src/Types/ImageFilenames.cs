using System;
using System.Collections.Generic;
using System.IO;

namespace ElroRia.Data.Types
{
    /// <summary>
    /// Holds the front and rear image paths of one item.
    /// </summary>
    public class ImageFilenames
    {
        public string FrontImageFilename
        {
            get;
            set;
        }

        public string RearImageFilename
        {
            get;
            set;
        }

        /// <summary>
        /// Creates the rear image path from the front image path by appending "_rear" to the base name.
        /// </summary>
        /// <param name="frontImagePath">frontImagePath must include a directory, the returned path uses the directory given.</param>
        /// <returns></returns>
        public static string CreateRearImagePath(string frontImagePath)
        {
            // Empty or whitespace input returns an empty string, not null.
            string rearImagePath = string.Empty;

            // we need a front image to derive the rear image name, _rear is appended to the base name
            if (!string.IsNullOrWhiteSpace(frontImagePath))
            {
                // "C:\img\a.tif" gives "C:\img\a_rear.tif"; the extension, dot included, is kept.
                string rearImageName = $"{Path.GetFileNameWithoutExtension(frontImagePath)}{ConfigurationConstants.RearImageNameSuffix}{Path.GetExtension(frontImagePath)}";

                string frontDirectory = Path.GetDirectoryName(frontImagePath);
                // A bare file name with no directory throws instead of returning a path relative
                // to the working folder.
                if (string.IsNullOrWhiteSpace(frontDirectory))
                {
                    throw new ArgumentNullException("The rear image path cannot be empty.");
                }

                rearImagePath = Path.Combine(frontDirectory, rearImageName);
            }

            return rearImagePath;
        }

        /// <summary>
        /// Entries have no leading dot, so ".png" does not match. Lookup is lowercase only.
        /// </summary>
        private static readonly HashSet<string> ValidExtensions = new HashSet<string>() { "png", "jpg", "bmp", "tif", "tiff", "jpeg", "pdf", "gif" };

        public static bool IsValidImageExtension(string ext)
        {
            // A null ext throws NullReferenceException.
            return ValidExtensions.Contains(ext.ToLower());
        }
    }
}
