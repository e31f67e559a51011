/*
 * Turns a list of ints into a one-column DataTable whose table and column names match the
 * _IntTableType table type and its ID column.
 */
using System.Collections.Generic;
using System.Data;

namespace MelsaRia.X9SQL
{
    public class IntTableType
    {
        public const string TableTypeName = "_IntTableType";
        public const string ColumnName = "ID";

        private readonly DataTable _idTable = new DataTable(TableTypeName);
        public DataTable IDTable { get { return _idTable; } }
        readonly List<int> _idList;

        public IntTableType(List<int> idList)
        {
            _idList = idList;
            CreateDataTableFromList();
        }

        void CreateDataTableFromList()
        {
            // Rows follow the list's order and duplicates are kept. The table is built once, in
            // the constructor, so later changes to the list do not appear in IDTable.
            _idTable.Columns.Add(ColumnName, typeof(int));
            foreach (int id in _idList)
            {
                DataRow row = _idTable.NewRow();
                row[ColumnName] = id;
                _idTable.Rows.Add(row);
            }
        }

    }
}
