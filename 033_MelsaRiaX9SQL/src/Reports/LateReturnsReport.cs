/*
 * Lists late returns as an ungrouped 148-wide table, with group headers from NullDataSet. The data
 * query gets three codes as parameters: the Federal update sub-queue, the Picked item information
 * log type and the LateReturns status.
 */
using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Reports
{
    public class LateReturnsReport : TableReportBase
    {
        protected override string GetReportTitle()
        { return "Late Returns"; }

        protected override string GetReportId()
        { return "DALSANO130.13"; }

        protected override void InitReport()
        {
            // The eleven column widths add up to 137 before any spacing, and the line width is set
            // to 148.
            ReportWidth = 148;
            IsGroupingEnabled = false;

            AddDataColumn("Return Reference\nNumber", "RRN", ReportColumnDataType.String, 16);
            AddDataColumn("Deposit\nAccount", "DepositAccount", ReportColumnDataType.String, 12);
            AddDataColumn("Check\nAmount", "Amount", ReportColumnDataType.Currency, 15).RightAlign();
            AddDataColumn("Return\nReason", "ReturnReason", ReportColumnDataType.String, 7).RightAlign();
            AddDataColumn("Deposit\nDate", "DepositDate", ReportColumnDataType.Date, 10);
            AddDataColumn("Return\nDate", "ReturnDate", ReportColumnDataType.Date, 10);
            AddDataColumn("Overdrawn\nBalance", "OverdrawnBalance", ReportColumnDataType.Currency, 15).RightAlign();
            // The first header lines of Routing, Account and Check Number join into one dashed
            // bracket labelled Check Details across the three columns. Changing their widths,
            // order or alignment breaks that banner.
            AddDataColumn("+ - - - - -\nRouting", "RoutingNumber", ReportColumnDataType.String, 11);
            AddDataColumn("- - Check Details\nAccount", "Account", ReportColumnDataType.String, 17).RightAlign();
            AddDataColumn("- - - - - - - - +\nCheck Number", "CheckNumber", ReportColumnDataType.String, 17).RightAlign();
            AddDataColumn("Channel", "Channel", ReportColumnDataType.String, 7).RightAlign();
        }

        protected override string GetGroupDiscriminatorField()
        { return null; }

        protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
        {
            return new SqlCommand(ReportQueries.NullDataSet, connection) { CommandType = CommandType.Text };
        }

        protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
        {
            // Enum members are cast to int, so the SQL receives their numeric codes as int
            // parameters.
            return new SqlCommand(ReportQueries.LateReturnsReportData13013, connection)
            {
                CommandType = CommandType.Text,
                Parameters =
                                {
                                    SqlParameterEx.CreateAsInt("@UpdateSubQueueID", (int)UpdateSubQueueID.Federal, ParameterDirection.Input),
                                    SqlParameterEx.CreateAsInt("@ItemInformationLogTypeID", (int)ItemInformationLogTypeID.Picked, ParameterDirection.Input),
                                    SqlParameterEx.CreateAsInt("@LateReturnsStatusID", (int)StatusCodes.LateReturns, ParameterDirection.Input)
                                }
            };
        }
    }
}
