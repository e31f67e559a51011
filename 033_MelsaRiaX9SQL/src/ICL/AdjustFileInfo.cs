/*
 * A plain data holder for one adjustment: an amount, its EItemAdjustmentType, an IsDebit flag and
 * a description, with no logic of its own.
 */
using System.Collections.Concurrent;
using System.Data.SqlClient;
using ElroRia.Data;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Linq;

namespace MelsaRia.X9SQL.ICL
{
    public class AdjustFileInfo
    {
        public decimal Amount { get; set; }
        public EItemAdjustmentType ItemAdjustmentType { get; set; }
        public bool IsDebit { get; set; }
        public string Description { get; set; }
    }
}
