/*
 * Reads and writes item adjustment records and a few related lookups in SQL Server, mostly through
 * stored procedures. Insert, Update, GetItemAdjustments and Exists share the caller's
 * o.Connection. Each of them opens it, binds a command to it and closes it in a finally block, so
 * they must not overlap on one SqlOptions object, and the connection must be closed when each call
 * starts. GetOverdrawnStatus and AdjItemCategoryID instead open a private SqlConnection built from
 * o.ConnectionString and dispose it. RetryMemberFailures hands its work to
 * DbCommon.ExecuteStoredProc. Apart from UpdateStatus, which delegates to Update, each method
 * sends exceptions to DbCommon.HandleException and, if that returns, gives back a fallback result:
 * null, false, 0, NotDetermined or the rows read so far.
 */
namespace MelsaRia.X9SQL
{
    using MelsaRia.Internal.Extensions;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;

    static internal class DbItemAdjustment
    {
        /// <returns>Returns the inserted ID, null if failure</returns>
        static public long? Insert(SqlOptions o, ItemAdjustmentInfo info)
        {
            // Stays null unless ExecuteInsertWithRetry supplies an ID, so a failed validation or a
            // handled exception makes the method return null.
            long? retInt = null;
            try
            {
                // Validation runs before the connection is opened. A failing rule throws into the
                // catch below, and the finally still calls Close, which a closed SqlConnection
                // accepts. A member account needs an AccountType, and member-type adjustments need
                // an ItemAccountID; other adjustment types may leave ItemAccountID null.
                if (!string.IsNullOrEmpty(info.MemberAccount) && info.AccountType == null)
                    throw new Exception($"AccountType is null for member account {info.MemberAccount}");

                if (!info.ItemAccountID.HasValue && info.AdjType == EItemAdjustmentType.Member)
                    throw new Exception("Item account id is required for member adjustments");
                // CostCenter and GLAccount are required for every adjustment type, and an empty
                // string is rejected the same as null.
                if (string.IsNullOrEmpty(info.CostCenter))
                    throw new Exception("Cost Center is not set");
                if (string.IsNullOrEmpty(info.GLAccount))
                    throw new Exception("General Ledger Account is not set");
                // The command is bound to the shared o.Connection, so the connection must be open
                // before execution. SqlConnection.Open throws if the connection is already open,
                // which is why each method here closes it in finally.
                o.Connection.Open();
                using(SqlCommand cmd = SqlCommandEx.GetSqlCommand("_ItemAdjustment_INSERT", o.Connection))
                { 
                    cmd.CommandType = CommandType.StoredProcedure;

                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, info.UserID, null), ParameterDirection.Input));
                    // Item key parameters are added only when an identifier is present; without
                    // one, the procedure receives no item key parameters at all.
                    if (info.ItemIdentifier != null)
                        cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(info.ItemIdentifier));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", info.FileID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemCategoryID", info.ItemCategoryID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsDebit", info.IsDebit, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsBatch", info.IsBatch, ParameterDirection.Input));
                    // Each CreateAsVarChar call carries a size argument (AccountType 3, GLAccount
                    // 50, AccountName 40, the others 20), so a change to a column width has to be
                    // made here as well.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountName", info.AccountName, 40, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@MemberAccount", info.MemberAccount, 20, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountType", info.AccountType, 3, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@Amount", info.Amount, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@GLAccount", info.GLAccount, 50, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccessNumber", info.AccessNumber, 20, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Description", info.Description, 20, ParameterDirection.Input));
                    // Enum values are cast to int and sent as tinyint, so AdjStatus and AdjType
                    // members must stay within 0 to 255.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@AdjStatus", (int)info.AdjStatus, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@AdjType", (int)info.AdjType, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@CostCenter", info.CostCenter, 20, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemAccountID", info.ItemAccountID, ParameterDirection.Input));
                    // These three parameters are optional: when the nullable property is null the
                    // parameter is omitted altogether, so the procedure's own handling of a
                    // missing parameter applies. OverdrawnStatus and TargetCloseStatus go as
                    // smallint, and TargetItemStatus goes as tinyint.
                    if (info.OverdrawnStatus != null)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@OverdrawnStatus", (int)info.OverdrawnStatus.Value));
                    if (info.TargetItemStatus != null)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@TargetItemStatus", (int)info.TargetItemStatus.Value, ParameterDirection.Input));
                    if (info.TargetCloseStatus != null)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@TargetCloseStatus", (int)info.TargetCloseStatus.Value));

                    // Whatever ExecuteInsertWithRetry yields, including a null, becomes the
                    // method's result unchanged.
                    retInt = SqlCommandEx.ExecuteInsertWithRetry(cmd, o);
                }
                // Returning inside try still runs the finally, so the shared connection is closed
                // before the caller gets the ID.
                return retInt;
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            finally
            {
                o.Connection.Close();
            }
            return retInt;
        }

        /// <summary>
        /// Updates ItemAdjustment with new Adjustment status
        /// </summary>
        static public bool UpdateStatus(SqlOptions o, EItemAdjustmentStatus status, long adjustID)
        {
            // Only AdjStatus and ItemAdjustmentID are set. Update sends just those two plus the
            // resolved user ID, so the other fields of this fresh object have no effect.
            var info = new ItemAdjustmentInfo();
            info.AdjStatus = status;
            info.ItemAdjustmentID = adjustID;
            return Update(o, info);
        }

        /// <summary>
        /// Updates ItemAdjustment
        /// </summary>
        static public bool Update(SqlOptions o, ItemAdjustmentInfo info)
        {
            bool retBool = false;
            try
            {
                o.Connection.Open();
                using (SqlCommand cmd = SqlCommandEx.GetSqlCommand("_ItemAdjustment_UPDATE", o.Connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    // ItemAdjustmentID is required: reading .Value on a null ID throws
                    // InvalidOperationException, which the catch handles, leaving the result
                    // false.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemAdjustmentID", info.ItemAdjustmentID.Value, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, info.UserID, null), ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@AdjStatus", (int)info.AdjStatus, ParameterDirection.Input));
                    // Success means exactly one row changed. A count of 1 gives true, while 0 (no
                    // matching ID), 2, or a null from the retry helper all give false, since a
                    // null int? compared with 1 is false.
                    int? rowsITrans = SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o);
                    int exRows = 1;
                    retBool = rowsITrans == exRows;
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            finally
            {
                o.Connection.Close();
            }
            return retBool;
        }

        static public List<ItemAdjustmentInfo> GetItemAdjustments(SqlOptions o, ItemAdjustmentCriteria iac)
        {
            // The list is filled row by row. If an exception is handled partway through reading,
            // the rows already added are still returned. With no matches it comes back empty,
            // never null.
            var ret = new List<ItemAdjustmentInfo>();
            try
            {
                var uName = DbUser.CurrentUserName;
                o.Connection.Open();
                using (SqlCommand cmd = SqlCommandEx.GetSqlCommand("_ItemAdjustment_SELECT", o.Connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    // Only ItemIdentifier, AdjStatus and AdjType are left out when null. The other
                    // filters are always added with whatever value the criteria hold, so the
                    // procedure decides how a null filter is treated.
                    if (iac.ItemIdentifier != null)
                        cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(iac.ItemIdentifier));
                    if (iac.AdjStatus != null)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@AdjStatus", (int)iac.AdjStatus.Value, ParameterDirection.Input));
                    if (iac.AdjType != null)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@AdjType", (int)iac.AdjType.Value, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemAdjustmentID", iac.ItemAdjustmentID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsDebit", iac.IsDebit, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsBatch", iac.IsBatch, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", iac.FileID, ParameterDirection.Input));
                    using (SqlDataReader result = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                    {
                        // The reader is checked for null before Read, so a null reader from the
                        // retry helper yields an empty list instead of an exception.
                        while (result != null && result.Read())
                        {
                            var adjInfo = new ItemAdjustmentInfo();
                            adjInfo.MemberAccount = result.GetString("MemberAccount");
                            adjInfo.ItemAccountID = result.GetLongOrNull("ItemAccountID");
                            adjInfo.AccountType = result.GetString("AccountType");
                            adjInfo.AccountSubType = result.GetString("AccountSubType");
                            adjInfo.AccessNumber = result.GetString("AccessNumber");
                            adjInfo.UserID = result.GetInt("UserID");
                            // Writes into the ItemIdentifier object held by the new
                            // ItemAdjustmentInfo rather than assigning a new identifier.
                            adjInfo.ItemIdentifier.ReturnItemID = result.GetLong("ReturnItemID");

                            adjInfo.ItemAdjustmentID = result.GetLongOrNull("ItemAdjustmentID");
                            adjInfo.IsDebit = result.GetBoolean("IsDebit", true);
                            adjInfo.IsBatch = result.GetBoolean("IsBatch", true);
                            adjInfo.AccountName = result.GetString("AccountName");
                            adjInfo.Amount = result.GetDecimal("Amount", decimal.Zero);
                            adjInfo.GLAccount = result.GetString("GLAccount");
                            adjInfo.RoutingNum = result.GetString("RoutingNum");
                            adjInfo.ReturnRef = result.GetLongOrNull("ReturnRef");
                            // Casts from int to an enum are not range-checked in C#, so an
                            // unexpected database value becomes an unnamed enum value rather than
                            // an error.
                            adjInfo.AdjStatus = (EItemAdjustmentStatus)result.GetInt("AdjStatus");
                            adjInfo.AdjType = (EItemAdjustmentType)result.GetInt("AdjType");
                            adjInfo.CostCenter = result.GetString("CostCenter");
                            adjInfo.ItemCategoryID = result.GetInt("ItemCategoryID");
                            adjInfo.ReturnReasonCode = result.GetChar("ReturnReason");
                            // The -1 passed here survives the cast to EOverdrawnStatus as -1, even
                            // if no member of the enum has that value.
                            adjInfo.OverdrawnStatus = (EOverdrawnStatus)result.GetInt("OverdrawnStatus", -1);
                            adjInfo.ItemStatus = (EItemStatus)result.GetInt("ItemStatus");
                            adjInfo.TargetItemStatus = (EItemStatus)result.GetInt("TargetItemStatus");
                            adjInfo.TargetCloseStatus = (ECloseStatus)result.GetInt("TargetCloseStatus");
                            adjInfo.PostingNote = result.GetString("PostingNote");
                            adjInfo.IsPosted = result.GetBoolean("IsPosted", false);
                            adjInfo.AvailableBalance = result.GetDecimal("AvailableBalance", decimal.Zero);
                            adjInfo.ProductCode = result.GetString("ProductCode");
                            adjInfo.IsPaperCapture = result.GetBoolean("IsPaperCapture", true);
                            adjInfo.PaperCaptureGenLetter = result.GetBoolean("PaperCaptureGenLetter", true);
                            adjInfo.BankName = result.GetString("BankName");
                            adjInfo.CheckNum = result.GetString("CheckNum");
                            adjInfo.DepositDate = result.GetDateTimeOrNull("DepositDate");
                            adjInfo.FeeAmount = result.GetDecimal("FeeAmount", decimal.Zero);
                            adjInfo.ManualHoldFound = result.GetBoolean("ManualHoldFound", false);
                            adjInfo.ReturnStatus = (EReturnClearingStatus)result.GetInt("ReturnStatus", 0);
                            adjInfo.SequenceNum = result.GetString("SequenceNum");
                            adjInfo.CheckAccountNum = result.GetString("CheckAccountNum");
                            adjInfo.LastSplitCategoryID = result.GetIntOrNull("LastSplitCategoryID");
                            ret.Add(adjInfo);
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            finally
            {
                o.Connection.Close();
            }
            return ret;
        }

        /// <summary>
        /// Returns true if a matching ItemAdjustment record exists
        /// </summary>
        static public bool Exists(SqlOptions o, ItemAdjustmentCriteria iac)
        {
            // Starts false, so a handled exception yields false. OutputAsBool's nullable result is
            // collapsed with GetValueOrDefault at the end, which maps null to false as well.
            bool? ret = false;
            try
            {
                var uName = DbUser.CurrentUserName;
                o.Connection.Open();
                using (SqlCommand cmd = SqlCommandEx.GetSqlCommand("_ItemAdjustment_EXISTS", o.Connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    if (iac.ItemIdentifier != null)
                        cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(iac.ItemIdentifier));
                    if (iac.AdjStatus != null)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@AdjStatus", (int)iac.AdjStatus.Value, ParameterDirection.Input));
                    if (iac.AdjType != null)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@AdjType", (int)iac.AdjType.Value, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemAdjustmentID", iac.ItemAdjustmentID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsDebit", iac.IsDebit, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsBatch", iac.IsBatch, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", iac.FileID, ParameterDirection.Input));
                    // @AdjExists is InputOutput and seeded with 0. Output parameter values are
                    // filled in only after the command completes, so it is read after
                    // ExecuteNonQueryWithRetry.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@AdjExists", 0, ParameterDirection.InputOutput));
                    SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o);
                    ret = SqlCommandEx.OutputAsBool(cmd, "@AdjExists");
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            finally
            {
                o.Connection.Close();
            }
            return ret.GetValueOrDefault(false);
        }


        static public EOverdrawnStatus GetOverdrawnStatus(SqlOptions o, ItemIdentifier iid)
        {
            // NotDetermined is the answer both when no _ItemEx row matches the ReturnItemID and
            // when an exception is handled.
            EOverdrawnStatus ret = EOverdrawnStatus.NotDetermined;
            try
            {
                var sql = "SELECT OverdrawnStatus FROM _ItemEx AS X WHERE ReturnItemID = @ReturnItemID";
                // Uses its own connection, disposed by the using block, so o.Connection is left
                // untouched and no finally is needed.
                using (SqlConnection con = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand(o.ConnectionString, con))
                {
                    cmd.CommandText = sql;
                    cmd.Parameters.AddWithValue("@ReturnItemID", iid.ReturnItemID);

                    con.Open();

                    using (SqlDataReader dr = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                    {
                        // Only the first row counts: the loop breaks after one assignment. If
                        // several rows share the ReturnItemID, which one comes first is not fixed,
                        // since the query has no ORDER BY.
                        while (dr.Read())
                        {
                             ret = (EOverdrawnStatus)dr.GetInt("OverdrawnStatus");
                             break;
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            return ret;
        }


        static public int? AdjItemCategoryID(SqlOptions o, long itemAdjustmentID)
        {
            // Null means either that no _ItemAdjustment row has this ID or that an exception was
            // handled. Otherwise the first row's ItemCategoryID is returned, because the loop
            // breaks after one read.
            int? ret = null;
            try
            {
                var sql = "SELECT ItemCategoryID FROM _ItemAdjustment WHERE ItemAdjustmentID = @ItemAdjustmentID";
                using (SqlConnection con = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand(o.ConnectionString, con))
                {
                    cmd.CommandText = sql;
                    cmd.Parameters.AddWithValue("@ItemAdjustmentID", itemAdjustmentID);

                    con.Open();

                    using (SqlDataReader dr = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                    {
                        while (dr.Read())
                        {
                            ret = dr.GetInt("ItemCategoryID");
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            return ret;
        }

        static public int RetryMemberFailures(SqlOptions o, long fileID)
        {
            // ExecuteStoredProc returns int?. A null result, or a handled exception before any
            // result arrives, becomes 0.
            int? ret = 0;
            try
            {
                var pl = new List<SqlParameter>();
                pl.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));
                ret = DbCommon.ExecuteStoredProc(o, "_ItemAdjustment_RetryMemberFailures", pl);
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            return ret.HasValue ? ret.Value : 0;
        }
    }
}
