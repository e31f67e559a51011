/*
 * Records a file by path, creator and creation time, with optional per-file counts of items,
 * amounts and review states. The name properties derive display forms from the stored path, and
 * IsValid both checks the required fields and fills in a missing creation time.
 */
using System;
using System.IO;

namespace ElroRia.Data.Models
{
    public class FileEntity
    {
        public long Id { get; set; }

        public string Name { get; set; }

        public DateTime DateCreated { get; set; }

        public int CreatedByUserId { get; set; }

        public string ErrorMessage { get; private set; }

        /// <summary>
        /// Strips the directories from the stored path: for a Name of in\batch.x9 this gives
        /// batch.x9, and NameWithoutExtension gives batch.
        /// </summary>
        public string NameNoPath
        {
            get
            {
                return Path.GetFileName(Name);
            }
        }


        public string NameWithoutExtension
        {
            get
            {
                return Path.GetFileNameWithoutExtension(Name);
            }
        }

        /// <summary>
        /// The file name, two spaces, then the creation time as month/day/two-digit year and
        /// 24-hour time.
        /// </summary>
        public string NameNoPathWithDate
        {
            get
            {
                return $"{NameNoPath}  Created:{DateCreated.ToString("MM/dd/yy HH:mm")}";
            }
        }

        public int? CheckItemCount { get; set; }

        public decimal? ItemAmount { get; set; }

        public int? MicrExceptionInReviewCount { get; set; }
        
        public int? AmountExceptionInReviewCount { get; set; }
        
        public int? ImageExceptionInReviewCount { get; set; }
        
        public int? DuplicateExceptionInReviewCount { get; set; }
        
        public int? AccountExceptionInReviewCount { get; set; }
        
        public int? CapturedCount { get; set; }
        
        public int? CheckItemInReviewCount { get; set; }
        
        public int? CheckItemIncludeCount { get; set; }
        
        public int? CheckItemExcludeCount { get; set; }
        
        public int? CompleteCount { get; set; }


        public bool IsValid()
        {
            var isValid = true;
            ErrorMessage = string.Empty;
            if (CreatedByUserId <= 0)
            {
                ErrorMessage += "The user Id who created the file must be specified for the file. ";
                isValid = false;
            }
            if (String.IsNullOrWhiteSpace(Name))
            {
                isValid = false;
                ErrorMessage += "The path of the file must be specified. ";
            }
            // Validation changes the entity: an unset creation time (DateTime.MinValue) is
            // replaced with the local current time, even when the other checks fail.
            if (DateCreated == DateTime.MinValue)
            {
                DateCreated = DateTime.Now;
            }
            return isValid;
        }
    }
}
