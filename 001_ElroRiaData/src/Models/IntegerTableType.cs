/*
 * Wraps a list of integers in a DataTable named IntegerTableType with a single int column Id, one
 * row per value in list order. Duplicates are kept, and an empty list gives a table with the
 * column but no rows.
 */
using System.Collections.Generic;
using System.Data;

namespace ElroRia.Data.Models
{
    public class IntegerTableType
    {
        public const string TableTypeName = "IntegerTableType";
        public const string ColumnName = "Id";
        private readonly List<int> _idList;
        public DataTable IdTable { get { return _idTable; } }
        /// <summary>
        /// The field initializer runs before the constructor body, so the table already exists when
        /// CreateDataTableFromList adds the column and rows.
        /// </summary>
        private readonly DataTable _idTable = new DataTable(TableTypeName);

        public IntegerTableType(List<int> idList)
        {
            _idList = idList;
            CreateDataTableFromList();
        }

        private void CreateDataTableFromList()
        {
            _idTable.Columns.Add(ColumnName, typeof(int));
            foreach (var id in _idList)
            {
                var idRow = _idTable.NewRow();
                idRow[ColumnName] = id;
                _idTable.Rows.Add(idRow);
            }
        }
    }
}
