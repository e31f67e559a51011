/*
 * Plain holder for a branch's integer ID together with its full and short names.
 */
using System.Data.SqlClient;

using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    public class Branch
    {
        public int BranchID { get; set; }
        public string FullName { get; set; }
        public string ShortName { get; set; }
    }

}
