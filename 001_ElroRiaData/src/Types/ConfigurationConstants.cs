/*
 * Collects shared constants for the data layer: substitution and date tokens, image extension
 * names and an open-file filter, transaction file extensions, work folder suffixes, DPI limits,
 * image name suffixes and MICR translation strings. The const members are compiled into the code
 * that uses them. X9FileExtensionsFilterList is a mutable static list that AddX9FileExtension can
 * extend at run time. ScannerMicrLineFilename derives a .txt file name from a front image name.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace ElroRia.Data.Types
{
    public class ConfigurationConstants
    {
        // tokens used by substitution rules
        public const string PayeeName = "%payee_name";
        public const string PayeeAccountNumber = "%payee_account_nbr";
        public const string BranchId = "%branch_id";
        public const string BankName = "%bank_name";

        // lists of allowed image file extensions
        public const string MixedImageExtension = "MIXED";
        public const string PdfExtension = "PDF";
        public const string JpgExtension = "JPG";
        public const string JpegExtension = "JPEG";
        public const string TifExtension = "TIF";
        public const string TiffExtension = "TIFF";
        public const string GifExtension = "GIF";
        public const string BmpExtension = "BMP";
        public const string PngExtension = "PNG";
        public const string ImageFileExtensionFilters = "(Image files)|*.jpg;*.jpeg;*.tif;*.tiff;*.gif;*.bmp;*.png;*.pdf";

        // List transaction file extensions that are allowed to be uploaded
        public static readonly List<string> X9FileExtensionsFilterList = new List<string>
        {
            ".nsf",
            ".csv",
            ".937",
            ".x937",
            ".dat",
            ".x187",
            ".187",
            ".ucd",
            ".sem",
            ".936",
            ".x936",
            ".sum"
        };

        // list of work folder extensions
        public static readonly string[] X9WorkFolderExtensions = {
            ".data"
        };

        public const string DataFolderSuffix = ".data";
        public const string NonCheckDataFolderSuffix = ".nonchecks";

        /// <summary>
        /// DpiLowTolerance and DpiHighTolerance sit 20 below and 20 above ConformingDpi, but they
        /// are separate literals, so changing ConformingDpi does not move them.
        /// </summary>
        public const int ConformingDpi = 200;
        public const int DpiLowTolerance = 180;
        public const int DpiHighTolerance = 220;

        public const string RearImageNameSuffix = "_rear";
        public const string FrontImageNameSuffix = "_front";
        public const string PageImageNameSuffix = "_page";

        public const string MonthToken = "%MM";
       
        public const string DayToken = "%DD";
       
        /// <summary>
        /// Because %YY is a prefix of %YYYY, any replacement of these tokens must handle %YYYY
        /// first. Replacing %YY first would turn %YYYY into the two-digit year followed by YY.
        /// </summary>
        public const string YearToken2 = "%YY";
       
        public const string YearToken4 = "%YYYY";
       
        public const string HourToken = "%HH";
       
        public const string MinuteToken = "%MI";
       
        public const string SecondToken = "%SS";

        
        public const string PaniniMicrTranslation = "0123456789:;<= *n";
        public const string PaniniAccountFormat = "1-2-3/,13,2,0,0,0,0,1";

        public const string AmpLibMicrTranslation = "0123456789ABCD* n";

        /// <summary>
        /// Null, empty or whitespace input is ignored, and a missing leading dot is added, so "x9"
        /// becomes ".x9". The duplicate test is case-sensitive, so ".CSV" would be added alongside
        /// ".csv". Additions change the shared static list for the rest of the process.
        /// </summary>
        public static void AddX9FileExtension(string extension)
        {
            if (!string.IsNullOrWhiteSpace(extension))
            {
                if (!extension.StartsWith("."))
                {
                    extension = $".{extension}";
                }
                if (!X9FileExtensionsFilterList.Contains(extension))
                {
                    X9FileExtensionsFilterList.Add(extension);
                }
            }
        }

        /// <summary>
        /// Creates a scanner micr filename when there is a valid front image file name to base it on or a .txt filename
        /// with a unique random name when passed no front image file name 
        /// </summary>
        /// <param name="frontImageFilename"></param>
        /// <returns></returns>
        public static string ScannerMicrLineFilename(string frontImageFilename)
        {
            // GetFileNameWithoutExtension drops both the directory and the extension, so
            // "C:\scans\0001_front.tif" yields "0001_front.txt". A null or empty input, or a path
            // ending in a separator, falls through to a name like "<guid>_.txt".
            frontImageFilename = Path.GetFileNameWithoutExtension(frontImageFilename);
            if (!string.IsNullOrWhiteSpace(frontImageFilename))
            {
                return $"{frontImageFilename}.txt";
            }
            return $"{Guid.NewGuid().ToString()}_.txt";
        }
    }
}
