/*
 * Gathers file-level helpers: creating and looking up FileEntity records and loading batch items
 * through repositories, plus static helpers that build timestamped names, pick non-colliding file
 * names and purge old files and folders from disk. Each repository-backed method builds a fresh
 * repository from the inherited ConnectionString, so no database state is held between calls. The
 * static helpers use only the file system, the clock and configuration.
 */
using ElroRia.Data.Extensions;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;
using MelsaRia.Tools.Extensions;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;

namespace ElroRia.Data
{
    public class FileEntityManager : BaseRepository
    {
        #region Constructors

        public FileEntityManager(string connectionString) : base(connectionString)
        {
            /* 
            * We can still pass the connection string to the FileEntityManager (and ItemManager, too) 
            * and let the FileEntityRepository do the work. There, the connection string will be used 
            * in the construction of the new repository object.
            */

        }

        public FileEntityManager()
        {

        }

        #endregion
        #region Class Property Getters and Functions

        public const int DefaultDaysToKeepTempFiles = 7;
        /// <summary>
        /// Reads the DaysToKeepTempFiles app setting; a missing or non-integer value gives 7.
        /// TryParse sets the out value to 0 on failure, which is why the fallback returns the
        /// constant rather than the variable.
        /// </summary>
        public static int DaysToKeepTempFiles
        {
            get
            {
                var daysToKeepTempFiles = DefaultDaysToKeepTempFiles;
                if (int.TryParse(ConfigurationManager.AppSettings["DaysToKeepTempFiles"], out daysToKeepTempFiles))
                {
                    return daysToKeepTempFiles;
                }
                return DefaultDaysToKeepTempFiles;
            }
        }

        public static string CreateFileNameBase(string baseFilename, TimeZoneInfo displayTimeZone)
        {
            // The time zone only affects this default, a stamp of the current time in that zone; a
            // non-blank baseFilename replaces it entirely after its date-time tokens are
            // substituted.
            string filenameBase = DateTimeEx.NowInTimeZone(displayTimeZone).ToyyyyMMdd_HHmmss();

            if (!string.IsNullOrWhiteSpace(baseFilename))
            {
                filenameBase = baseFilename.ReplaceDateTimeTokens();
            }
            return filenameBase;
        }
        #endregion Class Property Getters and Functions
        #region Fat-ass Public Functions
        public FileEntity GetLastFileByUser(int? createdByUserId = null)
        {
            var fileRepo = new FileEntityRepository(ConnectionString);
            return fileRepo.GetLast(createdByUserId);
        }

        public FileEntity CreateFile(int createdByUserId, string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                throw new Exception("Cannot create a new file without a filename.");
            }

            // DateCreated uses the machine's local clock, not a display time zone, and Id is
            // filled from the value Save returns.
            var fe = new FileEntity
            {
                CreatedByUserId = createdByUserId,
                DateCreated = DateTime.Now,
                Name = path
            };
            var fileRepo = new FileEntityRepository(ConnectionString);
            fe.Id = fileRepo.Save(fe);

            return fe;
        }

        public List<Item> GetItemsByBatch(List<Batch> batchList, List<ItemStatus> statusList,
            List<ItemType> itemTypes = null)
        {
            var items = new List<Item>();

            var itemRepo = new ItemRepository(ConnectionString);
            items = itemRepo.GetItemsForBatch(statusList, batchList, itemTypes);

            return items;
        }
        public static EntityCounts CleanAgedData(string folderPath, DateTime purgeBeforeDateTime,
            List<string> fileFilters = null, string[] folderFilters = null)
        {
            var purgeCounts = new EntityCounts();

            // A blank or missing folder returns all-zero counts without touching the disk.
            if (string.IsNullOrWhiteSpace(folderPath))
            {
                return purgeCounts;
            }
            if (!Directory.Exists(folderPath))
            {
                return purgeCounts;
            }
            var files = new List<string>();
            // Filters are matched as suffixes against the lower-cased full path, so they must be
            // given in lower case: ".tif" matches "A.TIF", but ".TIF" matches nothing. Only files
            // directly inside folderPath are considered.
            if (fileFilters != null)
            {
                var allfiles = Directory.EnumerateFiles(folderPath);
                files =
                    allfiles.Where(
                        file => fileFilters.Any(file.ToLower().EndsWith)).ToList();
            }
            else
            {
                files = Directory.EnumerateFiles(folderPath).ToList();
            }

            var filesDeleted = 0;
            foreach (var file in files)
            {
                // Files created at or after the cutoff are kept; only strictly older ones are
                // deleted.
                if (File.GetCreationTime(file) >= purgeBeforeDateTime) continue;
                File.Delete(file);
                filesDeleted++;
            }
            purgeCounts.FileCount = filesDeleted;

            var folders = new List<string>();
            // The same counter is reused to count deleted folders.
            filesDeleted = 0;
            if (folderFilters != null)
            {
                var allDirs = Directory.EnumerateDirectories(folderPath);
                folders =
                    allDirs.Where(
                        folder => folderFilters.Any(folder.ToLower().EndsWith)).ToList();
            }
            else
            {
                folders = Directory.EnumerateDirectories(folderPath).ToList();
            }
            foreach (var fld in folders)
            {
                if (Directory.GetCreationTime(fld) >= purgeBeforeDateTime) continue;
                // Each old subfolder is removed recursively with all its contents, whatever their
                // own ages, and counts as one folder.
                Directory.Delete(fld, true);
                filesDeleted++;
            }
            purgeCounts.FolderCount = filesDeleted;

            return purgeCounts;
        }
        public List<Item> GetItemsInBatchesByType(List<Batch> batchList, List<ItemStatus> itemStatus,
            bool includeNonChecks = false, bool includeCoupons = false)
        {
            List<Item> items;

            //These are confusing... itemTypes needs to be set to null if ALL items are to be returned
            var itemTypes = new List<ItemType>();
            // includeNonChecks wins over includeCoupons and passes no type list, which returns
            // every item type; includeCoupons alone restricts the result to coupons and checks,
            // and with neither flag only checks are returned.
            if (includeNonChecks)
            {
                items = GetItemsByBatch(batchList, itemStatus);
            }
            else if (includeCoupons)
            {
                itemTypes.Add(ItemType.Coupon);
                itemTypes.Add(ItemType.Check);
                items = GetItemsByBatch(batchList, itemStatus, itemTypes);
            }
            else
            {
                itemTypes.Add(ItemType.Check);
                items = GetItemsByBatch(batchList, itemStatus, itemTypes);
            }

            return items;
        }
        public static string GetUniqueFilename(string filename, string folder, TimeZoneInfo displayTimeZone,
            int numberOfTries = 10)
        {
            // Each retry appends the current time to the previous candidate, so names grow:
            // "a.txt" becomes "a_101500.txt", then "a_101500_101500.txt" if that also exists.
            // After numberOfTries the last candidate is returned as it is, and only the name is
            // returned, not the folder.
            for (var i = 0; File.Exists(Path.Combine(folder, filename)) && i < numberOfTries; i++)
            {
                filename = string.Format("{0}_{1}{2}", Path.GetFileNameWithoutExtension(filename),
                    DateTimeEx.NowInTimeZone(displayTimeZone).ToString("HHmmss"), Path.GetExtension(filename));
            }
            return filename;
        }

        public static string GetUniqueFilepath(string filenameWithPath, string suffix = "tmp", int numberOfTries = 10)
        {
            var count = 0;
            var filename = Path.GetFileName(filenameWithPath);
            var onlyFilename = Path.GetFileNameWithoutExtension(filenameWithPath);
            var extension = Path.GetExtension(filename);
            var filePath = Path.GetDirectoryName(filenameWithPath);

            // Unlike GetUniqueFilename, each suffix is built from the original name: "C:\x\a.csv"
            // tries "a_tmp0.csv", then "a_tmp1.csv", and so on. The loop stops after numberOfTries
            // renamings, and the final candidate is returned without being tested.
            while (File.Exists(Path.Combine(filePath, filename)) && count < numberOfTries)
            {
                filename = $"{onlyFilename}_{suffix}{count}{extension}";
                count++;
            }
            return Path.Combine(filePath, filename);
        }

        #endregion Fat-ass Public Functions
    }
}
