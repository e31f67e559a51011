/*
 * Turns a list of long ids into a DataTable named "BigIntegerTableType" with a single long column
 * "Id", one row per id in list order, duplicates kept. The table is filled once, in the
 * constructor, and is not rebuilt if the list changes later.
 */
using System.Collections.Generic;
using System.Data;

namespace ElroRia.Data.Models
{
    public class BigIntegerTableType
    {
        private readonly List<long> _idList;
        public const string TableTypeName = "BigIntegerTableType";
        public DataTable IdTable => _idTable;
        private readonly DataTable _idTable = new DataTable(TableTypeName);
        public const string ColumnName = "Id";

        public BigIntegerTableType(List<long> idList)
        {
            _idList = idList;
            CreateDataTableFromList();
        }

        private void CreateDataTableFromList()
        {
            _idTable.Columns.Add(ColumnName, typeof(long));
            // A null list throws here, during construction; an empty list gives a table with the
            // column and no rows.
            foreach (var id in _idList)
            {
                var row = _idTable.NewRow();
                row[ColumnName] = id;
                _idTable.Rows.Add(row);
            }
        }
    }
}
