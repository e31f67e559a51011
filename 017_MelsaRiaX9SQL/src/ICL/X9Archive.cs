/*
 * Wraps one ArchiveImage and exposes its item, storage, key and business date through pass-through
 * properties. Static settings shared by all instances hold the archive root folder, the archive
 * scheme and the date from which that scheme applies. The front and rear getters switch the same
 * image object between sides. ImagePath turns a stored file name into a full path and falls back
 * to the root folder for older business dates.
 */
using System.Linq;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.ICL;

namespace MelsaRia.X9SQL.ICL
{
    public class X9Archive
    {
        public static string SystemArchiveDir { get; set; }
        public static EArchiveScheme ArchiveScheme { get; set; }

        /// <summary>
        /// The setter resets to OneFolder first, then looks up the exact enum name,
        /// case-sensitively; null, empty or an unknown name leaves OneFolder, because the failed
        /// lookup's exception is swallowed.
        /// </summary>
        public static string ArchiveSchemeText
        {
            get { return ArchiveScheme.ToString(); }
            set
            {
                ArchiveScheme = EArchiveScheme.OneFolder;
                try
                {
                    if (!string.IsNullOrEmpty(value))
                        ArchiveScheme = ArchiveSchemeDictionary[value];
                }
                catch { /* do nothing */ }
            }
        }

        public ArchiveItem Item => CurrentImage.Item;
        public ArchiveStorage Storage => CurrentImage.Storage;

        /// <summary>
        /// Both getters flip IsFront on the single CurrentImage and return that same object, so a
        /// reference taken from FrontImage reports the rear side once RearImage has been read.
        /// </summary>
        public ArchiveImage FrontImage
        {
            get
            {
                CurrentImage.IsFront = true;
                return CurrentImage;
            }
        }

        public ArchiveImage RearImage
        {
            get
            {
                CurrentImage.IsFront = false;
                return CurrentImage;
            }
        }

        public ArchiveImage CurrentImage { get; set; } = new ArchiveImage(true);

        public string KeyName
        {
            get { return CurrentImage.KeyName; }
            set { CurrentImage.KeyName = value; }
        }

        public System.DateTime BusinessDate
        {
            get { return CurrentImage.Storage.BusinessDate; }
            set { CurrentImage.Storage.BusinessDate = value; }
        }

        /// <summary>
        /// Write-only; the value goes to the current image's item.
        /// </summary>
        public string SequenceNum
        {
            set { Item.SequenceNum = value; }
        }

        public string ImageRelativePath => CurrentImage.ImageRelativePath;


        public long? RRN
        {
            set { Item.RRN = value; }
        }

        public string ImagePath(string filename)
        {
            var path = filename;
            // A name without a directory is resolved in the storage's image folder. A name with a
            // directory is resolved under SystemArchiveDir, and for a business date before
            // ArchiveSchemeStartDate a missing file there falls back to the bare name directly
            // under SystemArchiveDir, e.g. sub/a.tif becomes SystemArchiveDir/a.tif.
            if (string.IsNullOrWhiteSpace(System.IO.Path.GetDirectoryName(filename)))
                path = System.IO.Path.Combine(Storage.ImageFolder, filename);
            else
            {
                path = System.IO.Path.Combine(SystemArchiveDir, filename);
                if (BusinessDate < ArchiveSchemeStartDate && !System.IO.File.Exists(path))
                {
                    var fn = System.IO.Path.GetFileName(filename);
                    path = System.IO.Path.Combine(SystemArchiveDir, fn);
                }
            }
            return path;
        }

        public X9Archive()
        {
            BusinessDate = System.DateTime.Now;
            SequenceNum = "";
            CurrentImage.IsFront = true;
        }

        public X9Archive(string seqNum, System.DateTime busDate, bool isFront)
        {
            BusinessDate = busDate;
            SequenceNum = seqNum;
            CurrentImage.IsFront = isFront;
        }

        public static System.DateTime ArchiveSchemeStartDate { get; set; } = new System.DateTime(2000, 1, 1);

        /// <summary>
        /// Maps each EArchiveScheme name to its value; static field initializers run before any
        /// static member is first used, so the ArchiveSchemeText setter can rely on it.
        /// </summary>
        private static System.Collections.Generic.Dictionary<string, EArchiveScheme> ArchiveSchemeDictionary =
            System.Enum.GetValues(typeof(EArchiveScheme))
                .Cast<EArchiveScheme>()
                .ToDictionary(x => System.Enum.GetName(typeof(EArchiveScheme), x), x => x);
    }
}
