using System.Collections.Generic;
using System.Data;

namespace ElroRia.Data.Models
{
    /// <summary>
    /// Wraps a list of strings as a one-column DataTable whose table and column names match the
    /// database table type, for use as a table-valued parameter.
    /// </summary>
    public class VarcharTableType
    {
        #region Fields
        public const string TableTypeName = "VarcharTableType";
        public const string ColumnName = "Value";

        private readonly DataTable _valueTable = new DataTable(TableTypeName);

        private readonly List<string> _valueList;

        #endregion

        #region Properties
        /// <summary>
        /// The data table that represents the list of varchars
        /// </summary>
        public DataTable ValueTable
        {
            get { return _valueTable; }
        }

        #endregion

        #region Constructors
        /// <summary>
        /// A class for holding a list of varchars in a format compatible with a VarcharTableType User Defined Datatype.  
        /// </summary>
        /// <param name="valueList">What in the table</param>
        public VarcharTableType(List<string> valueList)
        {
            _valueList = valueList;            
            // The table is filled once, in the constructor; later changes to the passed list are
            // not reflected in it. A null list throws here.
            CreateDataTableFromList();
        }

        #endregion

        /// <summary>
        /// Copy the _valueList into a DataTable with a single column called Value
        /// </summary>
        private void CreateDataTableFromList()
        {
            // The column name must match the column of the database table type named by
            // TableTypeName.
            _valueTable.Columns.Add(ColumnName, typeof(string));
            foreach (var value in _valueList)
            {
                var row = _valueTable.NewRow();
                row[ColumnName] = value;
                _valueTable.Rows.Add(row);
            }
        }
    }
}
