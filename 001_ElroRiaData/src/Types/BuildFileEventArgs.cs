/*
 * Holds the batches, items, optional original file id, ICL file entity and cash letter format for
 * a file build.
 */
using ElroRia.Data.Models;
using System.Collections.Generic;

namespace ElroRia.Data.Types
{
    public class BuildFileEventArgs
    {
        public List<Batch> BatchList { get; set; }

        public long? OriginalFileId { get; set; }

        public List<Item> ItemList { get; set; }

        public FileEntity IclFile { get; set; }

        public CashLetterFormat CashLetterFormat { get; set; }

    }
}
