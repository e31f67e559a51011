/*
 * Lists returned items grouped by the query's GroupDiscriminator field, with a header per group
 * giving business unit, item count and total value. The header and data queries both take the
 * Completed status code. Each header row carries a Completed flag that WriteGroupHeader uses to
 * relabel the business unit column before the base class writes the header. SanitizeField turns
 * close status values from their enum into display text before output.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Reports
{
    public class DailyFinalDispositionReport : TableReportBase
    {
        /// <summary>
        /// Kept from InitReport so WriteGroupHeader can change this column's header text for each
        /// group.
        /// </summary>
        private ReportColumn _businessUnitHeaderColumn;

        protected override string GetReportTitle()
        { return "Daily Final Disposition"; }

        protected override string GetReportId()
        { return "DALSANO130.10"; }

        protected override void InitReport()
        {
            IsGroupingEnabled = true;

            _businessUnitHeaderColumn = AddGroupHeaderColumn("Business Unit", "CategoryName", ReportColumnDataType.String, 55);
            AddGroupHeaderColumn("Number of Items", "NumberOfItems", ReportColumnDataType.Integer, 25);
            AddGroupHeaderColumn("Total Value", "TotalValue", ReportColumnDataType.Currency, 25);

            AddDataColumn("Return Reference\nNumber", "RRN", ReportColumnDataType.String, 16);
            AddDataColumn("Return\nReason", "ReturnReason", ReportColumnDataType.String, 15);
            AddDataColumn("Amount", "Amount", ReportColumnDataType.Currency, 15).RightAlign();
            AddDataColumn("Deposit\nAccount", "DepositAccount", ReportColumnDataType.String, 20);
            AddDataColumn("Check Number", "CheckNumber", ReportColumnDataType.String, 17).RightAlign();
            AddDataColumn("Channel", "Channel", ReportColumnDataType.String, 7).CenterAlign();
            AddDataColumn("Close Status", "CloseStatus", ReportColumnDataType.String, 34);
        }

        protected override string GetGroupDiscriminatorField()
        { return "GroupDiscriminator"; }

        protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
        {
            return new SqlCommand(ReportQueries.DailyFinalDispositionReportGroupHeaders13010, connection)
            {
                CommandType = CommandType.Text,
                Parameters =
                                {
                                    SqlParameterEx.CreateAsInt("@CompletedStatusID", (int)StatusCodes.Completed, ParameterDirection.Input),
                                }
            };
        }

        protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
        {
            return new SqlCommand(ReportQueries.DailyFinalDispositionReportData13010, connection)
            {
                CommandType = CommandType.Text,
                Parameters =
                                {
                                    SqlParameterEx.CreateAsInt("@CompletedStatusID", (int)StatusCodes.Completed, ParameterDirection.Input),
                                }
            };
        }

        /// <summary>
        /// The column object is shared by all groups, so the label is set on every header, not only
        /// when it changes. A DBNull in Completed makes Convert.ToBoolean throw.
        /// </summary>
        protected override void WriteGroupHeader(DataRow header, bool onPageBreak)
        {
            if (Convert.ToBoolean(header["Completed"]))
            {
                _businessUnitHeaderColumn.UpdateHeaderText("Completed items for");
            }
            else
            {
                _businessUnitHeaderColumn.UpdateHeaderText("Not Completed items for");
            }
            base.WriteGroupHeader(header, onPageBreak);
        }

        /// <summary>
        /// The cast to ECloseStatus unboxes, so the database value must already be of the enum's
        /// underlying type. Null and DBNull skip the conversion and go to the base method, as do
        /// all other fields.
        /// </summary>
        protected override object SanitizeField(string fieldName, object fieldValue)
        {
            if (fieldName == "CloseStatus" && fieldValue != null && fieldValue != DBNull.Value)
            {
                return ((ECloseStatus) fieldValue).ToDisplayString();
            }
            return base.SanitizeField(fieldName, fieldValue);
        }
    }
}
