/*
 * Defines two note models and the data access for the _AccountNote table. Get returns the notes of
 * one item account as AccountNoteUpdateInfo objects. Update writes one such object back through a
 * stored procedure and stores the returned ID in it. GetPostingNoteFailures lists the notes of one
 * file as AccountNoteInfo with item and account details. Each method opens its own connection,
 * sends any exception to DbCommon.HandleException and returns what it built before the failure.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    public class AccountNoteInfo
    {
        public ItemIdentifier ItemIdentifier { get; set; }
        public long? ItemAccountID { get; set; }
        public long? AccountNoteID { get; set; }
        public string Note { get; set; }
        public string AccessNumber { get; set; }
        public string DepositAccountNum { get; set; }
        public DateTime? PostingNoteDateTime { get; set; }
        public EPostingNoteStatus PostingNoteStatus { get; set; }

        /// <summary>
        /// Creating the ItemIdentifier here lets GetPostingNoteFailures set ReturnItemID on it
        /// directly, with no null check.
        /// </summary>
        public AccountNoteInfo()
        {
            this.ItemIdentifier = new ItemIdentifier();
        }
    }
    public class AccountNoteUpdateInfo
    {
        public long? ItemAccountID { get; set; }
        public long? AccountNoteID { get; set; }
        public EReservation Reservation { get; set; }
        public DateTime? PostingNoteDateTime { get; set; }
        public EPostingNoteStatus? PostingNoteStatus { get; set; }
        public string Note { get; set; }
        /// <summary>
        /// Built on each read from Note and PostingNoteDateTime; the setter discards any value. A
        /// null Note gives an empty string. Otherwise a note "Closed" with a date gives "Closed
        /// (Memo posted at &lt;date&gt;)", and without a date gives "Closed (Memo not posted)".
        /// </summary>
        public string PostingNoteText
        {
            get
            {
                if (Note == null)
                    return "";

                if (!PostingNoteDateTime.IsEmpty())
                    return string.Format("{0} (Memo posted at {1})", Note, PostingNoteDateTime);
                else
                    return string.Format("{0} (Memo not posted)", Note);
            }
            set { }
        }

        /// <summary>
        /// Both constructors call this, so Reservation starts as NoRequirement.
        /// </summary>
        private void Init()
        {
            Reservation = EReservation.NoRequirement;
        }
        public AccountNoteUpdateInfo()
        {
            Init();
        }
        /// <summary>
        /// Copies only Note and PostingNoteDateTime; the IDs and PostingNoteStatus stay null, so
        /// the copy needs an ItemAccountID or AccountNoteID before Update will accept it.
        /// </summary>
        public AccountNoteUpdateInfo(AccountNoteUpdateInfo from)
        {
            Init();
            Note = from.Note;
            PostingNoteDateTime = from.PostingNoteDateTime;
        }
    }

    static internal class DbAccountNote
    {
        static public List<AccountNoteUpdateInfo> Get(SqlOptions o, long? ItemAccountID)
        {
            List<AccountNoteUpdateInfo> list = new List<AccountNoteUpdateInfo>();

            try
            {
                // As in the letter getter, this throw lands in the local catch and ends in an
                // empty list if HandleException returns.
                if (!ItemAccountID.HasValue)
                    throw new Exception("ItemAccountID is not set");

                string currentUserName = DbUser.CurrentUserName;

                using (SqlConnection connection = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_AccountNote_SELECT", connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemAccountID", ItemAccountID, ParameterDirection.Input));

                    connection.Open();

                    using (SqlDataReader rdr = cmd.ExecuteReaderWithRetry(o))
                    {
                        while (rdr.Read())
                        {
                            var info = new AccountNoteUpdateInfo();
                            info.AccountNoteID       = rdr.GetLongOrNull("AccountNoteID");
                            info.ItemAccountID       = rdr.GetLongOrNull("ItemAccountID");
                            info.Note                 = rdr.GetString("Note");
                            // This column is read with GetDateTime here, while
                            // GetPostingNoteFailures reads it with GetDateTimeOrNull.
                            info.PostingNoteDateTime = rdr.GetDateTime("PostingNoteDateTime");
                            info.PostingNoteStatus = (EPostingNoteStatus)rdr.GetInt("PostingNoteStatus", 0);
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
        /// Needs at least one of ItemAccountID and AccountNoteID; for example, ItemAccountID null
        /// with AccountNoteID 7 passes. When both Note and PostingNoteStatus are null, it returns
        /// true at once without touching the database.
        /// </summary>
        static public bool Update(SqlOptions o, AccountNoteUpdateInfo info)
        {
            bool ret = false;

            try
            {
                if (!info.ItemAccountID.HasValue &&
                    !info.AccountNoteID.HasValue)
                {
                    throw new Exception("ItemAccountID or AccountNoteID must be defined");
                }

                if (info.Note == null && info.PostingNoteStatus == null)
                    return true;

                using (SqlConnection connection = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_AccountNote_UPDATE", connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.Parameters.Add(SqlParameterEx.IDParamAsLong());
                    cmd.Parameters.Add(SqlParameterEx.ErrParam());

                    connection.Open();

                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Reservation", (int)info.Reservation, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemAccountID", info.ItemAccountID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@AccountNoteID", info.AccountNoteID, ParameterDirection.Input));
                    // The note is sent as a varchar of size 140. PostingNoteStatus is added as a
                    // smallint only when set, so a null status is not sent at all.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Note", info.Note, 140, ParameterDirection.Input));
                    if (info.PostingNoteStatus != null)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@PostingNoteStatus", (int)info.PostingNoteStatus.Value));
                    

                    // Same result rule as the letter update: true only for exactly one affected
                    // row, and the output @nID is copied back whenever rc is non-null and at least
                    // 0.
                    int? rc = cmd.ExecuteNonQueryWithRetry(o);
                    if (rc == 1)
                        ret = true;
                    else
                        ret = false;
                    if (rc >= 0)
                        info.AccountNoteID = cmd.OutputAsLong("@nID");
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return ret;
        }
        /// <summary>
        /// Lists the notes of one file from _AccountNote_GetPostingNoteFailures. The row's
        /// ReturnItemID goes into the ItemIdentifier created by the constructor, and the
        /// MatchAccountNum column becomes DepositAccountNum.
        /// </summary>
        static public List<AccountNoteInfo> GetPostingNoteFailures(SqlOptions o, long fileID)
        {
            List<AccountNoteInfo> list = new List<AccountNoteInfo>();

            try
            {
                using (SqlConnection connection = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_AccountNote_GetPostingNoteFailures", connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));

                    connection.Open();
                    using (SqlDataReader rdr = cmd.ExecuteReaderWithRetry(o))
                    {
                        while (rdr.Read())
                        {
                            var info = new AccountNoteInfo();

                            info.AccountNoteID = rdr.GetLongOrNull("AccountNoteID");
                            info.ItemIdentifier.ReturnItemID = rdr.GetLongOrNull("ReturnItemID");
                            info.ItemAccountID = rdr.GetLongOrNull("ItemAccountID");
                            info.DepositAccountNum = rdr.GetString("MatchAccountNum");
                            info.AccessNumber = rdr.GetString("AccessNumber");
                            info.Note = rdr.GetString("Note");
                            info.PostingNoteStatus = (EPostingNoteStatus)rdr.GetInt("PostingNoteStatus", 0);
                            info.PostingNoteDateTime = rdr.GetDateTimeOrNull("PostingNoteDateTime");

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
    }
}
