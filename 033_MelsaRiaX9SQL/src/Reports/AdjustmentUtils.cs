/*
 * Moves adjustment items from one status to another within a date range, and checks whether the
 * debit and credit totals for one status match. Both operations run text queries from
 * ReportQueries against the X9 connection through the retry helpers. Each also passes the same
 * four general-ledger values from X9Settings alongside its date and status parameters. Any
 * exception goes to DbCommon.HandleException with the options used; if that call returns,
 * UpdateStatus simply ends and DoDebitsAndCreditsBalance returns false.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Icl;

namespace MelsaRia.X9SQL.Reports
{
    public class AdjustmentUtils
    {
        public static void UpdateStatus(EItemAdjustmentStatus fromStatus, EItemAdjustmentStatus toStatus, DateTime startDate, DateTime endDate, DBLogger logger)
        {
            SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
            // Retries wait 3000 ms between attempts. The same options object is later passed to
            // both the retry helper and HandleException.
            options.WaitBetweenRetriesMs = 3000;

            try
            {
                using (var connection = new SqlConnection(options.ConnectionString))
                {
                    connection.Open();

                    using (var command = new SqlCommand(ReportQueries.AdjustmentUpdateStatus, connection))
                    {
                        command.CommandType = CommandType.Text;
                        // The date range and both statuses are sent as parameters. Enum values go
                        // as their integer codes, so renumbering EItemAdjustmentStatus changes
                        // what the SQL matches.
                        command.Parameters.Add(SqlParameterEx.CreateAsDateTime("@StartDate", startDate));
                        command.Parameters.Add(SqlParameterEx.CreateAsDateTime("@EndDate", endDate));
                        command.Parameters.Add(SqlParameterEx.CreateAsInt("@FromStatus", (int)fromStatus, ParameterDirection.Input));
                        command.Parameters.Add(SqlParameterEx.CreateAsInt("@ToStatus", (int)toStatus, ParameterDirection.Input));
                        
                        //XA051 PODS Account Ledger Interface
                        command.Parameters.Add(SqlParameterEx.CreateAsVarChar("@GLAccountFRB", X9Settings.FedGeneralLedger, X9Settings.FedGeneralLedger.Length, ParameterDirection.Input));
                        // Each VarChar size is the setting's own length, so the full value is
                        // passed. A null setting would throw on .Length here, inside the try, and
                        // reach HandleException.
                        command.Parameters.Add(SqlParameterEx.CreateAsVarChar("@CostCenterFRB", X9Settings.FedCostCenter, X9Settings.FedCostCenter.Length, ParameterDirection.Input));
                        command.Parameters.Add(SqlParameterEx.CreateAsVarChar("@GLRedeposit", X9Settings.RedepositGeneralLedger, X9Settings.RedepositGeneralLedger.Length, ParameterDirection.Input));
                        command.Parameters.Add(SqlParameterEx.CreateAsVarChar("@GLLCR", X9Settings.LoanCollectionGeneralLedger, X9Settings.LoanCollectionGeneralLedger.Length, ParameterDirection.Input));

                        // The update runs with retry using the 3000 ms wait; the affected row
                        // count is not returned to the caller.
                        SqlCommandEx.ExecuteNonQueryWithRetry(command, options);
                    }
                }
            }
            catch (Exception ex) { DbCommon.HandleException(ex, options, ""); }
        }

        // Check to make sure debits and credits balance, return true if they do, false otherwise.
        public static bool DoDebitsAndCreditsBalance(EItemAdjustmentStatus status, DateTime startDate, DateTime endDate)
        {
            SqlOptions options = DbCommon.GetOptions(X9Settings.ConnectionString);
            options.WaitBetweenRetriesMs = 3000;

            // This stays false unless a totals row is read, so a handled exception makes the
            // method report "does not balance".
            bool itBalances = false;

            try
            {
                using (var connection = new SqlConnection(options.ConnectionString))
                {
                    using (var command = new SqlCommand(ReportQueries.AdjustmentDebitCreditTotals, connection))
                    {
                        command.CommandType = CommandType.Text;
                        command.Parameters.Add(SqlParameterEx.CreateAsDateTime("@StartDate", startDate));
                        command.Parameters.Add(SqlParameterEx.CreateAsDateTime("@EndDate", endDate));
                        command.Parameters.Add(SqlParameterEx.CreateAsInt("@Status", (int)status, ParameterDirection.Input));
                        
                        //XA051 PODS Account Ledger Interface
                        command.Parameters.Add(SqlParameterEx.CreateAsVarChar("@GLAccountFRB", X9Settings.FedGeneralLedger, X9Settings.FedGeneralLedger.Length, ParameterDirection.Input));
                        command.Parameters.Add(SqlParameterEx.CreateAsVarChar("@CostCenterFRB", X9Settings.FedCostCenter, X9Settings.FedCostCenter.Length, ParameterDirection.Input));
                        command.Parameters.Add(SqlParameterEx.CreateAsVarChar("@GLRedeposit", X9Settings.RedepositGeneralLedger, X9Settings.RedepositGeneralLedger.Length, ParameterDirection.Input));
                        command.Parameters.Add(SqlParameterEx.CreateAsVarChar("@GLLCR", X9Settings.LoanCollectionGeneralLedger, X9Settings.LoanCollectionGeneralLedger.Length, ParameterDirection.Input));

                        // The connection is opened only after all parameters are bound; it must be
                        // open before ExecuteReaderWithRetry runs.
                        connection.Open();

                        using (var dataReader = SqlCommandEx.ExecuteReaderWithRetry(command, options))
                        {
                            // Only the first row is used and the result of Read is not checked.
                            // With no row, the column access below throws and goes to
                            // HandleException.
                            dataReader.Read();

                            // Get the debit total
                            decimal debitTotal = 0;
                            // A NULL total counts as 0, so two NULL totals compare equal and the
                            // method returns true.
                            if (dataReader["DebitTotal"] != DBNull.Value)
                                debitTotal = (decimal)dataReader["DebitTotal"];
                            // Get the credit total
                            decimal creditTotal = 0;
                            if (dataReader["CreditTotal"] != DBNull.Value)
                                creditTotal = (decimal)dataReader["CreditTotal"];

                            // This is an exact decimal comparison: 250.00 against 250.00 gives
                            // true, while 250.00 against 249.99 gives false.
                            itBalances = (debitTotal == creditTotal);
                        }
                    }
                }
            }
            catch (Exception ex) { DbCommon.HandleException(ex, options, ""); }
            
            return itBalances;
        }
    }
}
