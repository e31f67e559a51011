/*
 * Holds per-category tallies, such as the files and folders removed by
 * FileEntityManager.CleanAgedData; every count starts at zero, and only the categories a caller
 * sets change.
 */
namespace ElroRia.Data
{
    public class EntityCounts
    {
        public EntityCounts()
        {
            FileCount = 0;
            BatchCount = 0;
            ItemCount = 0;
            LogCount = 0;
            FolderCount = 0;
            TransactionCount = 0;
        }

        public int FileCount { get; set; }
        public int BatchCount { get; set; }
        public int ItemCount { get; set; }
        public int LogCount { get; set; }
        public int FolderCount { get; set; }
        public int TransactionCount { get; set; }
    }
}
