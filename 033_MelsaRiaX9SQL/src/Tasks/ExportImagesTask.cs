/*
 * An image extraction task stored through BaseTask. It adds the cash letter date and two archive
 * flags as extra attributes and reads them back.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace MelsaRia.X9SQL.Tasks
{
    public class ExportImagesTask : BaseTask
    {
        public const string TaskType_ExtractImages = "ExtractImages";

        private const string TaskAttribute_CashLetterDate = "CashLetterDate";
        private const string TaskAttribute_ArchivePayed = "ArchivePayed";
        private const string TaskAttribute_ArchiveReturned = "ArchiveReturned";

        public DateTime CashLetterDate { get; set; }
        public bool ArchivePayed { get; set; }
        public bool ArchiveReturned { get; set; }

        public ExportImagesTask()
        {
            ThisTaskType = TaskType_ExtractImages;
            CashLetterDate = DateTime.Now;
            ArchivePayed = false;
            ArchiveReturned = false;
        }

        /// <summary>
        /// The date is written with ToShortDateString, so the time part is dropped and the text
        /// follows the current culture. A value read back lands at midnight.
        /// </summary>
        protected override List<XAttribute> OnGetExtraAttributes()
        {
            return new List<XAttribute>
            {
                new XAttribute(TaskAttribute_CashLetterDate, CashLetterDate.ToShortDateString()),
                new XAttribute(TaskAttribute_ArchivePayed, ArchivePayed.ToString()),
                new XAttribute(TaskAttribute_ArchiveReturned, ArchiveReturned.ToString())
            };
        }

        protected override void OnSetValues(XElement x)
        {
            // Parsed with the current culture to match how it was written. A missing
            // CashLetterDate attribute throws NullReferenceException, unlike the two flags, which
            // are read through GetBoolValue.
            CashLetterDate = Convert.ToDateTime(x.Attribute(TaskAttribute_CashLetterDate).Value);

            ArchivePayed = GetBoolValue(x, TaskAttribute_ArchivePayed);
            ArchiveReturned = GetBoolValue(x, TaskAttribute_ArchiveReturned);
        }

    }
}
