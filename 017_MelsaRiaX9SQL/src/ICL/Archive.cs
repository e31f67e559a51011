/*
 * Works out where a front or rear item image sits on disk and reads its bytes. ArchiveImage builds
 * a file name from the sequence number in its ArchiveItem and its front/rear flag. ArchiveStorage
 * supplies the folder: the system archive directory itself under the rollup scheme, and otherwise
 * a subfolder named from BusinessDate. ImageBuffer reads the file at the combined path.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.IO;
using System.Security.Cryptography;
using System.Data.SqlClient;

using MelsaRia.Ax9Lib;
using MelsaRia.COTSNet;

namespace MelsaRia.X9SQL.ICL
{
    public class ArchiveStorage
    {
        public DateTime BusinessDate { get; set; }
        /// <summary>
        /// Formats BusinessDate as yyyy-MM-dd, which gives one folder name per business day.
        /// </summary>
        public string SubDirRoot { get { return BusinessDate.ToString("yyyy-MM-dd"); } }

        bool ArchiveDirCreated { get; set; }

        public string ImageFolder
        {
            get
            {
                if (X9Archive.ArchiveScheme == EArchiveScheme.RollupArchiveDir)
                {
                    return X9Archive.SystemArchiveDir;
                }

                var dir = Path.Combine(X9Archive.SystemArchiveDir, SubDirRoot);

                // Creates the dated folder at most once per ArchiveStorage instance, so later
                // reads skip the file-system call. No folder is created under the rollup scheme.
                if (!ArchiveDirCreated)
                {
                    Directory.CreateDirectory(dir);
                    ArchiveDirCreated = true;
                }
                return dir;
            }
        }
    }

    public class ArchiveItem
    {
        public string SequenceNum { get; set; }
        /// <summary>
        /// Write-only. It stores the number as text and stores null as "0", so once it is set,
        /// ImageFileName no longer throws.
        /// </summary>
        public long? RRN { set { SequenceNum = value.GetValueOrDefault(0).ToString(); } }
    }

    public class ArchiveImage
    {
        internal ArchiveItem Item { get; set; } = new ArchiveItem();
        internal ArchiveStorage Storage { get; set; } = new ArchiveStorage();
        public bool IsFront { get; set; }

        public ArchiveImage(bool isFront)
        { IsFront = isFront; }

        public string ImageFileRoot
        {
            get
            {
                if (Item.SequenceNum == null) { throw new Exception("Sequence/RRN is not set"); }
                return Item.SequenceNum + (IsFront ? "F" : "R");
            }
        }

        public string ImagePath => Path.Combine(Storage.ImageFolder, ImageFileName);

 
        public byte[] ImageBuffer
        {
            get
            {
                DBLogger dbLogger = new DBLogger();
                try
                {
                    return File.ReadAllBytes(ImagePath);
                }
                catch (Exception e)
                {
                    // Logs the failure with its path, then rethrows the same exception to the
                    // caller.
                    dbLogger.LogErrorMessage(e, $"Error reading {ImagePath}");
                    throw;
                }
            }
        }

        public string KeyName
        {
            get
            {
                return Item.SequenceNum + (IsFront ? "F" : "R");
            }
            set
            {
                // An F anywhere in the value marks a front image, and every F and R is removed.
                // For example, 1234F gives IsFront true and SequenceNum 1234.
                IsFront = value.Contains("F");
                Item.SequenceNum = value.Replace("F", "").Replace("R", "");
            }
        }

        public string ImageFileName
        {
            get
            {
                if (Item.SequenceNum == null) { throw new Exception("ReturnRef or Sequence is not set"); }
                // For SequenceNum 1234 on a rear image, this yields PAPER_RETURN.1234R.tif.
                return $"PAPER_RETURN.{KeyName}.tif";
            }
        }

        public string ImageRelativePath
        {
            get
            {
                // Under the rollup scheme ImageFolder has no dated subfolder, so neither has this.
                if (X9Archive.ArchiveScheme == EArchiveScheme.RollupArchiveDir)
                    return ImageFileName;
                return Path.Combine(Storage.SubDirRoot, ImageFileName);
            }
        }

    }

}
