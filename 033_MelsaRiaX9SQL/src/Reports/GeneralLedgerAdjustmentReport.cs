/*
 * Prints the general ledger adjustment rows as a report grouped by BatchNumber, with each batch
 * headed by its transaction count and its credit and debit totals. It reads the same
 * AdjustmentData query with the same parameters as AdjustmentFile. It drops rows whose DebitCredit
 * is "98" and puts a blank line before every "02" row after the first in a batch. When a batch
 * ends, OnGroupCompleted starts the next batch on a new page; after batch "074" it first writes a
 * GeneralLedgerAdjustmentRedepositListingReport into the same writer. The two flags carry state
 * between WriteDataRow and OnGroupCompleted.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.X9SQL.Export;

namespace MelsaRia.X9SQL.Reports
{
    public class GeneralLedgerAdjustmentReport : TableReportBase
    {
        /// <summary>
        /// Still false on the first OnGroupCompleted call, so that call forces no new page. It is
        /// set true at the end of every call.
        /// </summary>
        private bool _firstBatchDisplayed;
        /// <summary>
        /// True once a "02" row has been seen in the current batch. It is cleared when a batch
        /// ends, so each batch's first credit has no blank line before it.
        /// </summary>
        private bool _firstCreditDisplayed;

        protected override string GetReportTitle()
        { return "General Ledger Adjustment Report "; }

        protected override string GetReportId()
        { return "DALSANO130.07"; }

        protected override void InitReport()
        {
            AddGroupHeaderColumn("Batch", "BatchLabel", ReportColumnDataType.String, 30);
            AddGroupHeaderColumn("Total Transactions", "TotalTransactions", ReportColumnDataType.Integer, 30);
            AddGroupHeaderColumn("Total Credits", "TotalCredits", ReportColumnDataType.Currency, 30);
            AddGroupHeaderColumn("Total Debits", "TotalDebits", ReportColumnDataType.Currency, 30);

            AddDataColumn("TR\nCD", "DebitCredit", ReportColumnDataType.String, 2);
            AddDataColumn("Account\nNumber", "GLAccountNumber", ReportColumnDataType.String, 20);
            AddDataColumn("Cost\nCenter", "CostCenter", ReportColumnDataType.String, 20);
            AddDataColumn("Return Reference\nNumber", "ReturnReferenceNumber", ReportColumnDataType.String, 17);
            AddDataColumn("Transaction Amount", "AmountDecimal", ReportColumnDataType.Currency, 19).RightAlign();
            AddDataColumn("Description", "AccountName", ReportColumnDataType.String, 45);
        }

        protected override string GetGroupDiscriminatorField()
        { return "BatchNumber"; }

        protected override SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection)
        {
            // Takes the same five parameters as the data query. Keep both lists in step so the
            // headers and the rows cover the same items.
            return new SqlCommand(ReportQueries.GeneralLedgerAdjustmentReportGroupHeader, connection)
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

        protected override SqlCommand GetDataSqlCommand(SqlConnection connection)
        {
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

        protected override object SanitizeField(string fieldName, object fieldValue)
        {
            // A missing reference or the string "0" prints as blank. The test is a string compare,
            // so "00" is still printed.
            if("ReturnReferenceNumber".Equals(fieldName))
            {
                if(fieldValue == null || fieldValue == DBNull.Value || 0.ToString() == (string)fieldValue)
                {
                    return string.Empty;
                }
            }
            return base.SanitizeField(fieldName, fieldValue);
        }

        protected override void WriteDataRow(IDataReader reader)
        {
            // Trace for one batch with rows 01, 02, 02, 98: the 01 row is written; the first 02
            // sets the flag and is written with no gap; the second 02 gets a blank line first; the
            // 98 row is not written. A row with a null DebitCredit fails all three tests and is
            // dropped.
            if(reader["DebitCredit"] != DBNull.Value && (string)reader["DebitCredit"] == "02" && _firstCreditDisplayed)
            {
                WriteNewLine();
            }
            if(reader["DebitCredit"] != DBNull.Value && (string)reader["DebitCredit"] == "02")
            {
                _firstCreditDisplayed = true;
            }
            if(reader["DebitCredit"] != DBNull.Value && (string)reader["DebitCredit"] != "98")
            {
                base.WriteDataRow(reader);
            }
        }

        protected override void OnGroupCompleted(object oldGroupingFieldValue, object newGroupingFieldValue)
        {
            // Equals against the literal matches only a string value "074". The embedded listing
            // starts numbering at the next page. When another batch follows, it runs first, then
            // ForceNewPage resumes this report one page after the listing's last page, so page
            // numbers keep running. For any other batch, the else-branch breaks the page only
            // after the first batch and only if another batch follows.
            if ("074".Equals(oldGroupingFieldValue))
            {
                var redepositListingReport = new GeneralLedgerAdjustmentRedepositListingReport(Writer);
                redepositListingReport.GenerateReport(new ExportOptions(ExportOptions) { StartExportOnPageNumber = PageNumber + 1 }, null);
                // A null new value means this was the last batch, so no further page is started.
                if (newGroupingFieldValue != null)
                {
                    ForceNewPage(redepositListingReport.PageNumber + 1);
                }
            }
            else if (_firstBatchDisplayed && newGroupingFieldValue != null)
            {
                ForceNewPage();
            }
            // Reset for the next batch: later batches get page breaks, and their first credit has
            // no gap before it.
            _firstBatchDisplayed = true;
            _firstCreditDisplayed = false;
        }
    }
}
