/*
 * Reads and writes the settings held in the _DBVersion table. One method flips a flag with a
 * direct UPDATE; the others call _DBVersion_ stored procedures or the _fnDoingMaintenance
 * function. GetSettings fills a VersionAndSettings from output parameters and SetSettings sends
 * one back, so a caller can read the record, change fields and write it again. Every method passes
 * any exception, with its SqlOptions, to DbCommon.HandleException, so this class throws only if
 * that handler does.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL
{
    internal static class DbVersion
    {

        /// <summary>
        /// Sets the TraceSQL flag with a plain UPDATE whose SET clause comes from
        /// DbCommon.AppendUpdateSet. The statement has no WHERE clause, so it sets the flag on
        /// every row of _DBVersion. If an empty table leaves zero rows updated, an error is logged
        /// and nothing is thrown.
        /// </summary>
        public static void EnableTraceSQL(SqlOptions o, bool enable)
        {
            try
            {

                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(o.ConnectionString, conn))
                    {

                        StringBuilder sb = new StringBuilder();
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@TraceSQL", enable));
                        DbCommon.AppendUpdateSet(ref sb, "TraceSQL = @TraceSQL"); 
                        cmd.CommandText = string.Format("UPDATE _DBVersion {0}", sb.ToString());

                        conn.Open();
                        // The retry call's result is compared with 0. Zero is logged as a failure;
                        // any other value logs which way the flag was turned.
                        if (cmd.ExecuteNonQueryWithRetry(o) == 0)
                        {
                            o.Log.LogErrorMessage("Unable to update TraceSQL");
                        }
                        else
                        {
                            if (enable)
                            {
                                o.Log.LogInformationMessage("Turned TraceSQL on");
                            }
                            else
                            {
                                o.Log.LogInformationMessage("Turned TraceSQL off");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
        }

        /// <summary>
        /// This and the next three setters wrap one value in a single input parameter and pass it
        /// to its own _DBVersion_UPDATE_ procedure through DbCommon.ExecuteStoredProc. Each sends
        /// one value instead of the whole record that SetSettings sends.
        /// </summary>
        public static void UpdateWebsiteUser(SqlOptions o, int userid)
        {
            try
            {
                List<SqlParameter> sqlParams = new List<SqlParameter>();
                sqlParams.Add(SqlParameterEx.CreateAsInt("@UserID", userid, ParameterDirection.Input));
                DbCommon.ExecuteStoredProc(o, "_DBVersion_UPDATE_WebsiteUserID", sqlParams);
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
        }

        public static void UpdateServiceUser(SqlOptions o, int userid)
        {
            try
            {
                List<SqlParameter> sqlParams = new List<SqlParameter>();
                sqlParams.Add(SqlParameterEx.CreateAsInt("@UserID", userid, ParameterDirection.Input));
                DbCommon.ExecuteStoredProc(o, "_DBVersion_UPDATE_ServiceUserID", sqlParams);
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
        }

        /// <summary>
        /// The percent is not range-checked here, so any int, whether negative or above 100,
        /// reaches the procedure as it is.
        /// </summary>
        public static void UpdateSQLMonitorPercentOfTimeout(SqlOptions o, int percent)
        {
            try
            {
                List<SqlParameter> sqlParams = new List<SqlParameter>();
                sqlParams.Add(SqlParameterEx.CreateAsInt("@SQLMonitorPercentOfTimeout", percent, ParameterDirection.Input));

                DbCommon.ExecuteStoredProc(o, "_DBVersion_UPDATE_SQLMonitorPercentOfTimeout", sqlParams);
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
        }

        public static void UpdateDoingMaintenance(SqlOptions o, bool doingMaintenance)
        {
            try
            {
                List<SqlParameter> sqlParams = new List<SqlParameter>();
                sqlParams.Add(SqlParameterEx.CreateAsBit("@DoingMaintenance", doingMaintenance, ParameterDirection.Input));

                DbCommon.ExecuteStoredProc(o, "_DBVersion_UPDATE_DoingMaintenance", sqlParams);
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
        }

        /// <summary>
        /// Despite its name, this writes every field of p through SetSettings. Take p from
        /// GetSettings and change only the business units, or the other settings are overwritten
        /// with whatever p holds.
        /// </summary>
        public static void UpdateBusinessUnits(SqlOptions o, VersionAndSettings p)
        {
            SetSettings(o, p);
        }

        /// <summary>
        /// Every setting comes back through InputOutput parameters of _DBVersion_GetSettings rather
        /// than a result set. The execute call's return value is ignored, and the outputs are
        /// copied into p afterwards.
        /// </summary>
        public static VersionAndSettings GetSettings(SqlOptions o)
        {
            VersionAndSettings p = new VersionAndSettings();

            try
            {
                string CurrentUserName = DbUser.CurrentUserName;

                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_DBVersion_GetSettings", conn))
                    {

                        cmd.CommandType = CommandType.StoredProcedure;
                        conn.Open();

                        // The input side carries the values of a newly built VersionAndSettings.
                        // When its SystemMode is null, the named fallback mode is sent so that the
                        // tinyint parameter still has a value.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@SystemMode", (int)(p.SystemMode ?? ESystemMode.X9Returns_InForwards_OutReturns), ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Version", p.Version, 18, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@TraceSQL", p.TraceSQL, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IfAuxIsNullUseRTandOnUsOnly", p.IfAuxIsNullUseRTandOnUsOnly, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsXml("@Vendors", p.Vendors, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsXml("@BusinessUnits", p.BusinessUnits, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@FeeAmount", p.FeeAmount, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@WebsiteUserID", p.WebsiteUserID, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ServiceUserID", p.ServiceUserID, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@DatabaseUserID", p.DatabaseUserID, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@SystemShortName", p.SystemShortName, 10, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@DoingMaintenance", p.DoingMaintenance, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@SQLMonitorPercentOfTimeout", p.SQLMonitorPercentOfTimeout, ParameterDirection.InputOutput));

                        // Eight sub-category status slots are declared as null InputOutput
                        // tinyints named @SubCategoryItemStatus1 to @SubCategoryItemStatus8 for
                        // the procedure to fill.
                        for (int j = 1; j <= 8; j++)
                        {
                            cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@SubCategoryItemStatus" + j.ToString(), null, ParameterDirection.InputOutput));
                        }

                        // Output values exist only after execution, so every read below must come
                        // after this call.
                        cmd.ExecuteScalarWithRetry(o);

                        p.Version = cmd.OutputAsString("@Version");
                        // A null mode falls back to enum value 1 and the two bits fall back to
                        // false. FeeAmount, the user IDs, DoingMaintenance and the percent stay
                        // nullable, so callers can tell when a value is unset.
                        p.SystemMode = (ESystemMode)(cmd.OutputAsInt("@SystemMode") ?? 1);
                        p.TraceSQL = cmd.OutputAsBool("@TraceSQL") ?? false;
                        p.IfAuxIsNullUseRTandOnUsOnly = cmd.OutputAsBool("@IfAuxIsNullUseRTandOnUsOnly") ?? false;
                        p.Vendors = cmd.OutputAsString("@Vendors");
                        p.BusinessUnits = cmd.OutputAsString("@BusinessUnits");
                        p.FeeAmount = cmd.OutputAsDecimal("@FeeAmount");
                        p.WebsiteUserID = cmd.OutputAsInt("@WebsiteUserID");
                        p.ServiceUserID = cmd.OutputAsInt("@ServiceUserID");
                        p.DatabaseUserID = cmd.OutputAsInt("@DatabaseUserID");
                        p.SystemShortName = cmd.OutputAsString("@SystemShortName");
                        p.DoingMaintenance = cmd.OutputAsBool("@DoingMaintenance");
                        p.SQLMonitorPercentOfTimeout = cmd.OutputAsInt("@SQLMonitorPercentOfTimeout");

                        for (int j = 1; j <= 8; j++)
                        {
                            int? val = cmd.OutputAsInt("@SubCategoryItemStatus" + j.ToString());
                            if (val != null)
                            {
                                // Slot j goes to array index j-1; for example,
                                // @SubCategoryItemStatus3 lands in index 2. A null output leaves
                                // that index as VersionAndSettings initialised it.
                                p.SubCategoryItemStatus[j-1] = (EItemStatus)val.Value;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            // If HandleException returns instead of throwing, the caller gets p holding only the
            // fields copied before the failure, or the defaults of a new instance.
            return p;
        }

        /// <summary>
        /// Writes the record through _DBVersion_UPDATE using input parameters only. It sends the
        /// completed and redeposit category IDs and statuses, which GetSettings never reads back.
        /// It sends none of the user IDs; those are written only by the single-value setters above.
        /// </summary>
        public static void SetSettings(SqlOptions o, VersionAndSettings p)
        {
            try
            {
                string CurrentUserName = DbUser.CurrentUserName;

                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_DBVersion_UPDATE", conn))
                    {

                        cmd.CommandType = CommandType.StoredProcedure;
                        conn.Open();

                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Version", p.Version, 18, ParameterDirection.Input));
                        // A null SystemMode leaves @SystemMode out entirely. In that case the
                        // mode-specific block below is skipped as well.
                        if (p.SystemMode != null) cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@SystemMode", (int)p.SystemMode, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@TraceSQL", p.TraceSQL, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IfAuxIsNullUseRTandOnUsOnly", p.IfAuxIsNullUseRTandOnUsOnly, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsXml("@Vendors", p.Vendors, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsXml("@BusinessUnits", p.BusinessUnits, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@CompleteItemCategoryID", p.CompleteItemCategoryID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@CompletedItemStatus", p.CompletedItemStatus, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@RedepositItemCategoryID", p.RedepositOrReturnItemCategoryID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@RedepositItemStatus", p.RedepositItemStatus, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@SQLMonitorPercentOfTimeout", p.SQLMonitorPercentOfTimeout, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@FeeAmount", p.FeeAmount, ParameterDirection.Input));

                        // Only this mode sends fixed sub-category statuses 1 to 7, the routing statuses
                        // Completed to LateReturns in their order, taken from the enum rather than from p.
                        // In other modes the procedure receives no sub-category parameters, and slot 8 is
                        // never sent.
                        if (p.SystemMode == ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards)
                        {
                            cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@SubCategoryItemStatus1", (int)EItemStatus.Completed, ParameterDirection.Input));
                            cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@SubCategoryItemStatus2", (int)EItemStatus.Unmatched, ParameterDirection.Input));
                            cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@SubCategoryItemStatus3", (int)EItemStatus.Research, ParameterDirection.Input));
                            cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@SubCategoryItemStatus4", (int)EItemStatus.Hold, ParameterDirection.Input));
                            cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@SubCategoryItemStatus5", (int)EItemStatus.Exceptions, ParameterDirection.Input));
                            cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@SubCategoryItemStatus6", (int)EItemStatus.Redeposits, ParameterDirection.Input));
                            cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@SubCategoryItemStatus7", (int)EItemStatus.LateReturns, ParameterDirection.Input));
                        }

                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@SystemShortName", p.SystemShortName, 10, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@DoingMaintenance", p.DoingMaintenance, ParameterDirection.Input));

                        // As in GetSettings, the scalar result is discarded; only the write
                        // matters.
                        cmd.ExecuteScalarWithRetry(o);
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
        }

        /// <summary>
        /// Returns true only when _fnDoingMaintenance yields true. A null result, or an exception
        /// that HandleException swallows, gives false, because val starts at false and is compared
        /// with true.
        /// </summary>
        public static bool IsDoingMaintenance(SqlOptions o)
        {
            bool? val = false;
            try
            {
                val = DbCommon.ExecuteFunctionAsBool(o, "_fnDoingMaintenance");
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            return val == true;
        }
    }
}
