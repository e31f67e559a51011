/*
 * Reads, updates, deletes and re-creates rows of the _AccountLetter table through SQL Server
 * stored procedures and one inline batch. Both getters open a new connection for each call, read
 * rows with ExecuteReaderWithRetry and fill letter objects through the shared Read helper. The
 * notification query also adds account, address and return fields. Every public method catches all
 * exceptions and passes them to DbCommon.HandleException with the options, then returns whatever
 * result it had built so far. No state is kept between calls; each call needs only the SqlOptions
 * connection string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    static internal class DbAccountLetter
    {
        /// <summary>
        /// Fills the fields shared by both letter kinds from the current reader row, so callers
        /// must have called rdr.Read() first. LetterType and LetterStatus come through GetInt with
        /// 0 passed as the fallback and are then cast straight to the enums. The three timestamps
        /// use GetDateTime, not an OrNull variant.
        /// </summary>
        static private void Read(SqlDataReader rdr, BaseLetterInfo info)
        {
            info.AccountLetterID = rdr.GetLongOrNull("AccountLetterID");
            info.ItemAccountID = rdr.GetLongOrNull("ItemAccountID");
            info.LetterType = (ELetterType)rdr.GetInt("LetterType", 0);
            info.LetterStatus = (ELetterStatus)rdr.GetInt("LetterStatus", 0);
            info.SubmitDateTime = rdr.GetDateTime("SubmitDateTime");
            info.PrepDateTime = rdr.GetDateTime("PrepDateTime");
            info.PrintDateTime = rdr.GetDateTime("PrintDateTime");
            info.PrepFileName = rdr.GetString("PrepFileName");
        }
        /// <summary>
        /// Returns every letter row that _AccountLetter_SELECT yields for one item account. The
        /// list is created before the try, so if reading fails partway the rows already added are
        /// still returned, unless DbCommon.HandleException rethrows.
        /// </summary>
        static public List<AccountLetterInfo> GetAccountLetters(SqlOptions o, long? ItemAccountID)
        {
            List<AccountLetterInfo> list = new List<AccountLetterInfo>();

            try
            {
                // A missing ID throws into this method's own catch block, so the caller gets an
                // empty list instead of the exception, unless HandleException rethrows it.
                if (!ItemAccountID.HasValue)
                    throw new Exception("ItemAccountID is not set");

                string currentUserName = DbUser.CurrentUserName;

                using (SqlConnection connection = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_AccountLetter_SELECT", connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemAccountID", ItemAccountID, ParameterDirection.Input));

                    connection.Open();

                    using (SqlDataReader rdr = cmd.ExecuteReaderWithRetry(o))
                    {
                        while (rdr.Read())
                        {
                            var info = new AccountLetterInfo();
                            Read(rdr, info);
                            list.Add(info);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return list;
        }
        /// <summary>
        /// Selects letters across all accounts by lists of types and statuses, plus an optional
        /// date window, file ID and return item ID; the nullable filters are passed to the
        /// procedure as they are.
        /// </summary>
        static public List<NotificationLetterInfo> GetNotificationLetters(SqlOptions o, 
            List<ELetterType> letterTypeList, List<ELetterStatus> statusList, 
            DateTime? dtStart, DateTime? dtEnd, long? redoFileID, long? redoReturnItemID)
        {
            var list = new List<NotificationLetterInfo>();

            try
            {
                // Null status or type lists become empty int lists, so both table-valued
                // parameters are always sent. For example, statusList null and letterTypeList [A,
                // B] give an empty @LetterStatuses and an @LetterTypes holding the two enum values
                // as ints.
                var letterStatus = new List<int>();
                if (statusList != null)
                    foreach (var letterStatusEnum in statusList)
                        letterStatus.Add((int)letterStatusEnum);

                var letterTypes = new List<int>();
                if (letterTypeList != null)
                    foreach (var letterTypeEnum in letterTypeList)
                        letterTypes.Add((int)letterTypeEnum);

                using (SqlConnection connection = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_AccountLetter_SELECT_ByLetterStatus", connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.Parameters.Add(SqlParameterEx.CreateAsIntTable("@LetterTypes", letterTypes, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsIntTable("@LetterStatuses", letterStatus, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@StartDate", dtStart));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@EndDate", dtEnd));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", redoFileID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", redoReturnItemID, ParameterDirection.Input));

                    connection.Open();
                    using (var rdr = cmd.ExecuteReaderWithRetry(o))
                    {
                        while (rdr.Read())
                        {
                            var info = new NotificationLetterInfo();

                            // The shared helper fills the base letter fields first; the columns
                            // read below belong only to the result set of the by-status procedure.
                            Read(rdr, info);

                            info.ReturnItemID = rdr.GetLongOrNull("ReturnItemID");
                            // FileID is read from the FileID column, so it holds the FileName
                            // row's file id.
                            info.FileID = rdr.GetLongOrNull("FileID");
                            info.FileName = rdr.GetString("FileName");
                            info.ReturnRef = rdr.GetLongOrNull("ReturnRef");
                            info.ItemCategoryID = rdr.GetIntOrNull("ItemCategoryID");
                            info.CheckNumber = rdr.GetString("CheckNumASCheckNumber");
                            info.HoldDateTime = rdr.GetDateTimeOrNull("HoldDateTime");
                            info.DebitAmount = rdr.GetDecimalOrNull("DebitAmount");
                            info.AccountType = rdr.GetString("AccountType");
                            info.AccountSubType = rdr.GetString("AccountSubType");
                            info.ClosingBalance = rdr.GetDecimalOrNull("ClosingBalance");
                            info.AccountNum = rdr.GetString("AccountNum");
                            info.AccessNumber = rdr.GetString("AccessNumber");

                            info.FullName = rdr.GetString("FullName");
                            info.Address1 = rdr.GetString("Address1");
                            info.Address2 = rdr.GetString("Address2");
                            info.Address3 = rdr.GetString("Address3");
                            info.Address4 = rdr.GetString("Address4");
                            info.City = rdr.GetString("City");
                            info.StateProvince = rdr.GetString("StateProvince");
                            info.PostalCode = rdr.GetString("PostalCode");
                            info.CountryCode = rdr.GetString("CountryCode");
                            info.FeeAmount = rdr.GetDecimalOrNull("FeeAmount");
                            info.ReturnReasonChar = rdr.GetString("ReturnReasonChar");
                            info.RecordedDateTime = rdr.GetDateTimeOrNull("RecordedDateTime");
                            info.DepositDate = rdr.GetDateTimeOrNull("DepositDate");

                            list.Add(info);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return list;
        }
        /// <summary>
        /// Writes one letter through _AccountLetter_UPDATE and returns true only when the procedure
        /// reports exactly one affected row.
        /// </summary>
        static public bool Update(SqlOptions o, AccountLetterInfo info)
        {
            bool ret = false;

            try
            {
                // The call is rejected only when the item-account-plus-type key is incomplete and
                // AccountLetterID is also missing. For example, ItemAccountID 5 with LetterType
                // null passes if AccountLetterID is 12, but fails if it is null.
                if (!info.ItemAccountID.HasValue ||
                    !info.LetterType.HasValue)
                {
                    if (!info.AccountLetterID.HasValue)
                        throw new Exception("ItemAccountID, LetterType or AccountLetterID must be defined");
                }

                using (SqlConnection connection = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_AccountLetter_UPDATE", connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.Parameters.Add(SqlParameterEx.IDParamAsLong());
                    cmd.Parameters.Add(SqlParameterEx.ErrParam());

                    connection.Open();

                    // These inputs are added after the connection opens; all that matters is that
                    // they are present before ExecuteNonQueryWithRetry runs.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@AccountLetterID", info.AccountLetterID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemAccountID", info.ItemAccountID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Reservation", (int)info.Reservation, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@PrepFileName", info.PrepFileName, 80, ParameterDirection.Input));
                    // LetterStatus and LetterType are left out entirely when null instead of being
                    // sent as DBNull, so the procedure decides what a missing parameter means.
                    if (info.LetterStatus.HasValue)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@LetterStatus", (int)info.LetterStatus.Value, ParameterDirection.Input));
                    if (info.LetterType.HasValue)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@LetterType", (int)info.LetterType.Value, ParameterDirection.Input));

                    // A null or other count than 1 gives false, and an exception leaves ret at its
                    // initial false.
                    int? rc = cmd.ExecuteNonQueryWithRetry(o);
                    if (rc == 1)
                        ret = true;
                    else
                        ret = false;
                    // A null rc makes this lifted comparison false, so the output @nID is copied
                    // back into info.AccountLetterID only when a count came back, including a
                    // count of 0.
                    if (rc >= 0)
                        info.AccountLetterID = cmd.OutputAsLong("@nID");
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return ret;
        }
        /// <summary>
        /// Deletes one letter by its ID through DbCommon.ExecuteStoredProc and reports success for
        /// any positive count, unlike Update, which requires exactly 1.
        /// </summary>
        static public bool Delete(SqlOptions o, long itemLetterID)
        {
            // Because rc starts at 0, a handled exception gives false; a null result also gives
            // false, since null > 0 is false.
            int? rc = 0;

            try
            {
                var spParams = new List<SqlParameter>();
                spParams.Add(SqlParameterEx.CreateAsBigInt("@AccountLetterID", itemLetterID, ParameterDirection.Input));

                rc = DbCommon.ExecuteStoredProc(o, "_AccountLetter_DELETE", spParams);
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return rc > 0;
        }

        /// <summary>
        /// Creates a pending letter for a return item when none exists yet, using inline SQL
        /// instead of a stored procedure. The batch takes the lowest ItemAccountID of the return
        /// item and inserts a row with LetterStatus 1, the current server time and
        /// LetterGenType_DEPRECATED as the type. It does so only if that account has no
        /// _AccountLetter row and the type column is not null.
        /// </summary>
        static public bool ReSubmitPhase1Letter(SqlOptions o, ItemIdentifier iid)
        {
            bool f_ret = false;
            try
            {
                // A null ItemIdentifier or a missing ReturnItemID throws into the local catch, so
                // the method returns false if HandleException does not rethrow.
                if (iid == null || !iid.ReturnItemID.HasValue)
                    throw new Exception("ReturnItemID not set");

                // The NOT EXISTS test and the LEFT JOIN filtered on L.ItemAccountID IS NULL both
                // exclude accounts that already have a letter, so a second run for the same return
                // item inserts nothing more.
                string sqlStr =
                    @"IF NOT EXISTS( SELECT L.ItemAccountID   
                        FROM _ItemEx X  
                        INNER JOIN (SELECT ReturnItemID, MIN(ItemAccountID) AS ItemAccountID FROM _ItemAccount GROUP BY ReturnItemID) A ON A.ReturnItemID = X.ReturnItemID  
                        INNER JOIN  _AccountLetter L ON L.ItemAccountID = A.ItemAccountID
                        WHERE X.ReturnItemID = @ReturnItemID   
                        ) 
                    BEGIN  
                        INSERT INTO _AccountLetter (ItemAccountID, LetterType, LetterStatus, SubmitDateTime) 
                            SELECT A.ItemAccountID,    LetterGenType_DEPRECATED,     1,  GETDATE()
                            FROM _ItemEx X  
                            INNER JOIN (SELECT ReturnItemID, MIN(ItemAccountID) AS ItemAccountID FROM _ItemAccount GROUP BY ReturnItemID) A ON A.ReturnItemID = X.ReturnItemID  
                            LEFT OUTER JOIN (SELECT ItemAccountID FROM _AccountLetter GROUP BY ItemAccountID) L ON L.ItemAccountID = A.ItemAccountID
                            WHERE X.ReturnItemID = @ReturnItemID AND LetterGenType_DEPRECATED IS NOT NULL AND L.ItemAccountID IS NULL
                    END";

                using (var conn = new SqlConnection(o.ConnectionString))
                using (var cmd = new SqlCommand(o.ConnectionString, conn))
                {
                    // CommandText replaces the text set by the constructor, and the default
                    // CommandType of Text runs the batch as written.
                    cmd.CommandText = sqlStr;

                    // AddWithValue infers the parameter type from the boxed long value;
                    // ReturnItemID is known to have a value here because of the check above.
                    cmd.Parameters.AddWithValue("@ReturnItemID", iid.ReturnItemID);

                    conn.Open();
                    // f_ret becomes true only if the reader yields at least one row; the loop
                    // breaks after the first row, and no rows leave it false.
                    using (var rdr = cmd.ExecuteReaderWithRetry(o))
                    {
                        while (rdr.Read())
                        {
                            f_ret = true;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return f_ret;
        }
    }
}
