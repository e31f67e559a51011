/*
 * Lists adjustments with status QueuedForRedeposit as a text table, with a header block showing
 * transaction and debit totals above the per-item lines. The header query and the detail query
 * receive the same five parameters: the status and the four general-ledger settings. No grouping
 * discriminator field is given. Return reference numbers that are zero or missing print blank, and
 * a fixed message covers the no-data case.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL.Reports
{
    internal class GeneralLedgerAdjustmentRedepositListingReport : TableReportBase
    {
        /// <summary>
        /// The caller supplies the TextWriter, so the output can go into a writer that other code
        /// also uses.
        /// </summary>
        internal GeneralLedgerAdjustmentRedepositListingReport(System.IO.TextWriter textWriter)
            : base(textWriter) { }

        protected override string GetReportTitle() { return @"General Ledger Adjustment Report "; }

        protected override string GetReportId() { return "DALSANO130.07"; }

        protected override void InitReport()
        {
            // The title cell is bound to DummyHeader and uses an empty group header separator. The
            // other two header cells read TotalTransactions and TotalDebits.
            this.AddGroupHeaderColumn("Automatic Redeposit Listing", @"DummyHeader", ReportColumnDataType.String, 32)
                .WithGroupHeaderSeparator(@"");
                
            this.AddGroupHeaderColumn("Total Transactions", @"TotalTransactions", ReportColumnDataType.Integer, 30);
            this.AddGroupHeaderColumn("Total Debits", @"TotalDebits", ReportColumnDataType.Currency, 30);

            this.AddDataColumn("Return Reference\nNumber", @"ReturnReferenceNumber", ReportColumnDataType.String, 17);
            // Amounts come from AmountDecimal and are right-aligned; descriptions come from
            // AccountName.
            this.AddDataColumn("Transaction Amount", @"AmountDecimal", ReportColumnDataType.Currency, 19).RightAlign();
            this.AddDataColumn("Description", @"AccountName", ReportColumnDataType.String, 45);
        }

        protected override string GetGroupDiscriminatorField()
        {
            return null;
        }

        protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
        {
            // Uses the same parameter set as GetDataSqlCommand; if either query changes, keep both
            // parameter lists in step.
            return new SqlCommand(ReportQueries.GeneralLedgerAdjustmentRedepositListingReportGroupHeader, connection)
            {
                CommandType = CommandType.Text,
                Parameters = 
                {
                    SqlParameterEx.CreateAsInt("@Status", (int)EItemAdjustmentStatus.QueuedForRedeposit, ParameterDirection.Input),
                    //XA051 PODS Account Leger Interface
                    SqlParameterEx.CreateAsVarChar("@GLAccountFRB", X9Settings.FedGeneralLedger, X9Settings.FedGeneralLedger.Length, ParameterDirection.Input),
                    SqlParameterEx.CreateAsVarChar("@CostCenterFRB", X9Settings.FedCostCenter, X9Settings.FedCostCenter.Length, ParameterDirection.Input),
                    SqlParameterEx.CreateAsVarChar("@GLRedeposit", X9Settings.RedepositGeneralLedger, X9Settings.RedepositGeneralLedger.Length, ParameterDirection.Input),
                    SqlParameterEx.CreateAsVarChar("@GLLCR", X9Settings.LoanCollectionGeneralLedger, X9Settings.LoanCollectionGeneralLedger.Length, ParameterDirection.Input)
                }
            };
        }

        protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
        {
            return new SqlCommand(ReportQueries.GeneralLedgerAdjustmentRedepositListingReportData, connection)
            {
                CommandType = CommandType.Text,
                Parameters = 
                {
                    SqlParameterEx.CreateAsInt("@Status", (int)EItemAdjustmentStatus.QueuedForRedeposit, ParameterDirection.Input),
                    //XA051 PODS Account Leger Interface
                    SqlParameterEx.CreateAsVarChar("@GLAccountFRB", X9Settings.FedGeneralLedger, X9Settings.FedGeneralLedger.Length, ParameterDirection.Input),
                    SqlParameterEx.CreateAsVarChar("@CostCenterFRB", X9Settings.FedCostCenter, X9Settings.FedCostCenter.Length, ParameterDirection.Input),
                    SqlParameterEx.CreateAsVarChar("@GLRedeposit", X9Settings.RedepositGeneralLedger, X9Settings.RedepositGeneralLedger.Length, ParameterDirection.Input),
                    SqlParameterEx.CreateAsVarChar("@GLLCR", X9Settings.LoanCollectionGeneralLedger, X9Settings.LoanCollectionGeneralLedger.Length, ParameterDirection.Input)
                }
            };
        }

        protected override object SanitizeField(string fieldName, object fieldValue)
        {
            // For ReturnReferenceNumber, null, DBNull or the exact string "0" become an empty
            // string. So "0" prints blank, but "00" or "123" go on to the base. The string cast
            // needs a text value; a numeric one would throw InvalidCastException.
            if ("ReturnReferenceNumber".Equals(fieldName))
            {
                // Strip out 0 return reference numbers.
                if (fieldValue == null || fieldValue == DBNull.Value || "0" == (string)fieldValue)
                {
                    return string.Empty;
                }
            }

            // All other fields, and non-zero reference numbers, use the base report's handling.
            return base.SanitizeField(fieldName, fieldValue);
        }

        protected override string GetNoDataMessage()
        {
            return "No automatic redeposits to list.";
        }
    }
}
