/*
 * Holds a connection string and a file ID list together, so both can travel as the single state
 * object of a thread-pool work item.
 */
namespace X9ToOracle
{
    public class OracleArchiveInfo
    {
        private string mconnString;
        private string mfileIDList;

        public OracleArchiveInfo(string connString, string fileIDList)
        {
            mconnString = connString;
            mfileIDList = fileIDList;
        }
        public string ConnString { get { return mconnString; } }
        public string FileIDList { get { return mfileIDList; } }
    }
}
