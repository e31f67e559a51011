using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;

namespace MelsaRia.X9Lib
{
    /// <summary>
    /// Turns the picture files of a folder (JPEG, PNG, BMP, GIF) into TIFF files beside them, the
    /// image format X9 files carry.
    /// </summary>
    internal static class Images
    {
        static readonly string[] Extensions = { ".jpg", ".jpeg", ".png", ".bmp", ".gif" };

        internal static X9Result ConvertFromImages(string folder, bool recursive)
        {
            if (string.IsNullOrEmpty(folder) || !Directory.Exists(folder))
            {
                return X9Result.FileOrDirDoesNotExist;
            }
            var files = Directory.GetFiles(folder, "*.*", recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly)
                .Where(f => Extensions.Contains(Path.GetExtension(f).ToLowerInvariant()));
            foreach (var file in files)
            {
                using (var image = Image.FromFile(file))
                {
                    image.Save(Path.ChangeExtension(file, ".tif"), ImageFormat.Tiff);
                }
            }
            return X9Result.Success;
        }
    }
}
