/*
 * Carries the outcome of an item data import: three counts, a report file name, an error flag and
 * message, and a list of ItemCounts. The constructor starts these at zero, empty or false. The
 * counts are stored as set, and none is computed from the others. ToString prints a summary line,
 * a blank line, then each entry's own ToString. For example, 8 imported of 10 with 2 not imported
 * gives "Imported 8 items out of 10 total items. 2 items did not match. ".
 */
using ElroRia.Data.Models;
using System.Text;

using ItemCountsList = System.Collections.Generic.List<ElroRia.Data.Models.ItemCounts>;

namespace ElroRia.Data.Types
{
    public class ItemDataImportResult
    {
        public int NumberImported
        {
            get;
            set;
        }

        public int NumberNotImported
        {
            get;
            set;
        }

        public int NumberToImport
        {
            get;
            set;
        }

        public string ReportFilename
        {
            get;
            set;
        }

        public string ErrorMessage
        {
            get;
            set;
        }

        public bool IsError
        {
            get;
            set;
        }

        public ItemCountsList ItemCounts
        {
            get;
            set;
        }

        public ItemDataImportResult()
        {
            NumberToImport = 0;
            NumberImported = 0;
            NumberNotImported = 0;
            ReportFilename = string.Empty;
            ErrorMessage = string.Empty;
            IsError = false;
            ItemCounts = new ItemCountsList();
        }

        public override string ToString()
        {
            StringBuilder summary = new StringBuilder();

            summary.AppendLine($"Imported {NumberImported} items out of {NumberToImport} total items. {NumberNotImported} items did not match. ");
            summary.AppendLine();

            foreach (var itemCount in ItemCounts)
            {
                summary.AppendLine(itemCount.ToString());
            }

            return summary.ToString();
        }
    }
}
