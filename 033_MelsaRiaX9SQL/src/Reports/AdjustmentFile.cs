/*
 * Writes adjustment rows from the database as fixed-width text records, with headers, paging,
 * grouping, spacing between columns and the no-data line all switched off so the output holds only
 * records. InitReport builds two column layouts: the detail layout goes through the base
 * AddDataColumn, and the alternate layout goes into this class's own list. WriteDataRow checks
 * each row's DebitCredit value, sends "98" rows through the alternate list, and sends every other
 * row through the base layout. With no separator space, each layout adds up to 240 characters
 * (2+8+15+2+15+8+8+15+38+17+50+62 and 2+8+4+4+4+8+8+8+4+9+17+17+1+32+1+113), so changing a width
 * in one layout makes its records a different length from the other's.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Reports
{
    public class AdjustmentFile : TableReportBase
    {
        /// <summary>
        /// Columns for rows whose DebitCredit is "98". Only AddAlternateDataColumn fills this list
        /// and only WriteAlternateDataRow reads it.
        /// </summary>
        private readonly List<ReportColumn> _dataColumnsAlternate = new List<ReportColumn>();

        protected override string GetReportTitle()
        { return "AdjustmentFile"; }

        protected override string GetReportId()
        { return "RDTGL"; }

        protected override void InitReport()
        {
            // Turns off every piece of page decoration so the writer emits bare fixed-width fields
            // with nothing between or around them.
            ShowHeaders = false;
            IsGroupingEnabled = false;
            AddSpaceBetweenColumns = false;
            IsPagingEnabled = false;
            ShowNoDataLine = false;
            WriteSpaceOnNewLine = false;

            // Detail layout. Code-like and numeric fields are right-aligned with '0' as fill
            // character, while text and Dummy columns use a space. Header text is empty because
            // headers are off.
            AddDataColumn("", "DebitCredit", ReportColumnDataType.String, 2).RightAlign().WithFillCharacter('0');
            AddDataColumn("", "Dummy", ReportColumnDataType.String, 8).WithFillCharacter(' ');
            AddDataColumn("", "GLAccountNumber", ReportColumnDataType.String, 15).RightAlign().WithFillCharacter('0');
            AddDataColumn("", "AccountLevel", ReportColumnDataType.String, 2).RightAlign().WithFillCharacter('0');
            AddDataColumn("", "CostCenter", ReportColumnDataType.String, 15).RightAlign().WithFillCharacter('0');
            // The MMddyyyy format always yields exactly 8 characters, which matches the column
            // width.
            AddDataColumn("", "TransactionDate", ReportColumnDataType.Date, 8).WithFormatString("MMddyyyy");
            AddDataColumn("", "Dummy", ReportColumnDataType.String, 8).WithFillCharacter(' ');
            AddDataColumn("", "AdjReturnReferenceNumber", ReportColumnDataType.String, 15).RightAlign().WithFillCharacter('0');
            AddDataColumn("", "Dummy", ReportColumnDataType.String, 38).WithFillCharacter(' ');
            // Format "D" writes the integer as plain digits with no separators, and the '0' fill
            // with right alignment pads it to 17 characters, e.g. 12345 with zeros on its left.
            AddDataColumn("", "AmountNoDecimal", ReportColumnDataType.Integer, 17).RightAlign().WithFillCharacter('0').WithFormatString("D");
            AddDataColumn("", "AdjAccountName", ReportColumnDataType.String, 50).WithFillCharacter(' ');
            AddDataColumn("", "Dummy", ReportColumnDataType.String, 62).WithFillCharacter(' ');
            
            // Alternate layout for "98" rows. AddAlternateDataColumn returns the column, so the
            // same fluent calls configure it.
            AddAlternateDataColumn("", "DebitCredit", ReportColumnDataType.String, 2).RightAlign().WithFillCharacter('0');
            AddAlternateDataColumn("", "Dummy", ReportColumnDataType.String, 8).WithFillCharacter(' ');
            AddAlternateDataColumn("", "Company", ReportColumnDataType.String, 4).RightAlign().WithFillCharacter('0');
            AddAlternateDataColumn("", "Dummy", ReportColumnDataType.String, 4).WithFillCharacter(' ');
            AddAlternateDataColumn("", "BatchNumber", ReportColumnDataType.String, 4).RightAlign().WithFillCharacter('0');
            AddAlternateDataColumn("", "Dummy", ReportColumnDataType.String, 8).WithFillCharacter(' ');
            AddAlternateDataColumn("", "Dummy", ReportColumnDataType.String, 8).WithFillCharacter(' ');
            AddAlternateDataColumn("", "Dummy", ReportColumnDataType.String, 8).WithFillCharacter(' ');
            AddAlternateDataColumn("", "Company", ReportColumnDataType.String, 4).RightAlign().WithFillCharacter('0');
            AddAlternateDataColumn("", "AdjustmentCount", ReportColumnDataType.Integer, 9).RightAlign().WithFillCharacter('0').WithFormatString("D");
            // AmountNoDecimal is placed twice, so the same value fills two adjacent 17-character
            // fields.
            AddAlternateDataColumn("", "AmountNoDecimal", ReportColumnDataType.Integer, 17).RightAlign().WithFillCharacter('0').WithFormatString("D");
            AddAlternateDataColumn("", "AmountNoDecimal", ReportColumnDataType.Integer, 17).RightAlign().WithFillCharacter('0').WithFormatString("D");
            AddAlternateDataColumn("", "Dummy", ReportColumnDataType.String, 1).WithFillCharacter('5');
            AddAlternateDataColumn("", "Dummy", ReportColumnDataType.String, 32).WithFillCharacter(' ');
            AddAlternateDataColumn("", "Dummy", ReportColumnDataType.String, 1).WithFillCharacter('R');
            AddAlternateDataColumn("", "Dummy", ReportColumnDataType.String, 113).WithFillCharacter(' ');
        }

        protected override string GetGroupDiscriminatorField()
        { return null; }

        protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
        {
            // Grouping is disabled, so group headers come from the NullDataSet query.
            return new SqlCommand(ReportQueries.NullDataSet, connection) { CommandType = CommandType.Text };
        }

        protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
        {
            // Status 2 and the four general ledger and cost center settings are sent as
            // parameters, and each varchar is sized to its own setting's length.
            // GeneralLedgerAdjustmentReport runs this same query with the same parameters.
            return new SqlCommand(ReportQueries.AdjustmentData, connection)
            {
                CommandType = CommandType.Text,
                Parameters =
                {
                    SqlParameterEx.CreateAsInt("@Status", 2, ParameterDirection.Input),
                    SqlParameterEx.CreateAsVarChar("@GLAccountFRB", X9Settings.FedGeneralLedger, X9Settings.FedGeneralLedger.Length, ParameterDirection.Input),
                    SqlParameterEx.CreateAsVarChar("@CostCenterFRB", X9Settings.FedCostCenter, X9Settings.FedCostCenter.Length, ParameterDirection.Input),
                    SqlParameterEx.CreateAsVarChar("@GLRedeposit", X9Settings.RedepositGeneralLedger, X9Settings.RedepositGeneralLedger.Length, ParameterDirection.Input),
                    SqlParameterEx.CreateAsVarChar("@GLLCR", X9Settings.LoanCollectionGeneralLedger, X9Settings.LoanCollectionGeneralLedger.Length, ParameterDirection.Input)
                }
            };
        }

        protected override void WriteDataRow(IDataReader reader)
        {
            // The DBNull check comes first so a null DebitCredit is never cast to string, which
            // would throw. Such rows fall through to the detail layout.
            if (reader["DebitCredit"] != DBNull.Value && ((string)reader["DebitCredit"]) == "98")
            {
                this.WriteAlternateDataRow(reader);
            }
            else
            {
                base.WriteDataRow(reader);
            }
        }

        /// <summary>
        /// Mirrors AddDataColumn but stores the column in the alternate list instead of the base
        /// layout.
        /// </summary>
        protected ReportColumn AddAlternateDataColumn(string headerText, string fieldName, ReportColumnDataType dataType, int width)
        {
            var column = new ReportColumn(headerText, fieldName, dataType, width);
            _dataColumnsAlternate.Add(column);
            return column;
        }

        /// <summary>
        /// Reuses the base two-argument WriteDataRow with the alternate column list. It is virtual
        /// so a subclass can change how "98" rows are written.
        /// </summary>
        protected virtual void WriteAlternateDataRow(IDataReader reader)
        {
            WriteDataRow(reader, _dataColumnsAlternate);
        }
    }
}
