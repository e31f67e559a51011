/*
 * Defines the note record for an item and a holder for display values, and reads and writes notes
 * through stored procedures. DbItemNote.Add inserts a note for an item identifier, Update rewrites
 * an existing note chosen by ItemNoteID, and Get rebuilds all notes of an item, taking each row's
 * identifier from the reader. Both writes pass the record's UserID through DbUser.GetUserID and
 * send Reservation as its integer value. Each call opens its own connection and routes errors to
 * DbCommon.HandleException, which leaves false or an empty list when it does not rethrow.
 */
using MelsaRia.Internal.Extensions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL
{
    public class ItemNoteInfo
    {
        public long? ItemNoteID { get; set; }
        public ItemIdentifier ItemIdentifier { get; set; }
        /// <summary>
        /// Code outside this assembly can read UserID but not set it. In Get it is filled from the
        /// row.
        /// </summary>
        public int? UserID { get; internal set; }
        public EReservation Reservation { get; set; }
        public string Note { get; set; }
        public DateTime? LastUpdated { get; set; }

        public ItemNoteInfo()
        {
            // Default to NoRequirement
            this.Reservation = EReservation.NoRequirement;
            this.ItemIdentifier = new ItemIdentifier();
        }
    }

    /// <summary>
    /// Holds an item's values plus two derived text properties that turn the return reason and
    /// deposit date into display strings.
    /// </summary>
    public class ItemNoteParts
    {
        public EItemStatus ItemStatus { get; set; }
        public decimal ItemAmount { get; set; }
        public string RRN { get; set; }
        public string CheckAccount { get; set; }
        public string DepositAccount { get; set; }
        public string BankName { get; set; }
        public string CheckNumber { get; set; }

        public string SequenceNum { get; set; }
        public char ReturnReasonCode { get; set; }
        /// <summary>
        /// Returns the short text X9Settings gives for ReturnReasonCode. If that lookup throws for
        /// any reason, it returns an empty string, so reading this property does not raise an
        /// exception.
        /// </summary>
        public string ReturnReasonShortText
        {
            get
            {
                try
                {
                    return X9Settings.GetShortReason(ReturnReasonCode);
                }
                catch
                {
                    return "";
                }
            }
        }

        public DateTime? DepositDate { get; set; }
        public string DepositDateText
        {
            get
            {
                string s = "XX/XX/XX";
                // A null date, or one not later than DateTimeEx.EarliestDate(), yields the
                // "XX/XX/XX" placeholder. Other dates get two-digit month and day and a four-digit
                // year, and the "/" in the format is replaced by the current culture's date
                // separator.
                if (DepositDate != null && DepositDate > DateTimeEx.EarliestDate())
                    s = DepositDate.Value.ToString("MM/dd/yyyy");
                return s;

            }
        }

        public ItemNoteParts()
        {
            this.DepositDate = null;
        }
    }

    internal static class DbItemNote
    {
        /// <summary>
        /// Sends the item parameters, the resolved user id, the reservation as an int, and the note
        /// as varchar of size 255. The note counts as added only when exactly one row is affected.
        /// ItemNoteID on info is not filled in by this call.
        /// </summary>
        public static bool Add(SqlOptions o, ItemNoteInfo info)
        {
            // Starts false, so an exception swallowed by HandleException reports the note as not
            // added.
            bool bAdded = false;
            try
            {
                using (var con = new SqlConnection(o.ConnectionString))
                using (var cmd = new SqlCommand("_ItemNote_INSERT", con))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    con.Open();

                    cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(info.ItemIdentifier));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, info.UserID), ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Reservation", (int)info.Reservation, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Note", info.Note, 255, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.IDParamAsInt());
                    cmd.Parameters.Add(SqlParameterEx.ErrParam());

                    bAdded = SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o) == 1;
                }

            }
            catch (Exception exc)
            {
                DbCommon.HandleException(exc, o);
            }
            return bAdded;
        }

        public static bool Update(SqlOptions o, ItemNoteInfo info)
        {
            // Starts false, so a handled exception reports failure.
            bool bUpdated = false;
            try
            {
                using (var con = new SqlConnection(o.ConnectionString))
                using (var cmd = new SqlCommand("_ItemNote_UPDATE", con))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    con.Open();
                    // A missing ItemNoteID is sent as -1 rather than null. No item parameters are
                    // sent, so the note is chosen by its id alone, and the call reports success
                    // only when exactly one row changes.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemNoteID", info.ItemNoteID ?? -1, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, info.UserID), ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Reservation", (int)info.Reservation, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Note", info.Note, 255, ParameterDirection.Input));

                    bUpdated = SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o) == 1;
                }// end using SqlConnection
            }
            catch (Exception exc)
            {
                DbCommon.HandleException(exc, o);
            }
            return bUpdated;
        }

        /// <summary>
        /// Builds one note per row. Reservation is not read from the row, so every returned note
        /// keeps the constructor default NoRequirement. The identifier is built from the row
        /// through DbCommon.GetItemIdentifier rather than reusing iid.
        /// </summary>
        public static List<ItemNoteInfo> Get(SqlOptions o, ItemIdentifier iid)
        {
            List<ItemNoteInfo> list = new List<ItemNoteInfo>();
            try
            {
                string currentUserName = DbUser.CurrentUserName;
                using (var con = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand("_ItemNote_SELECT", con))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(iid));

                        con.Open();
                        using (var dr = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                        {
                            while (dr.Read())
                            {
                                ItemNoteInfo inot = new ItemNoteInfo();
                                inot.Note = dr.GetString("Note");
                                inot.LastUpdated = dr.GetDateTime("LastUpdated");
                                inot.UserID = dr.GetInt("UserID");

                                inot.ItemNoteID = dr.GetLong("ItemNoteID");
                                inot.ItemIdentifier = DbCommon.GetItemIdentifier(dr);
                                list.Add(inot);
                            }
                        }//end using(SqlCommand)
                    }//using(SqlCommand..
                }//using(SqlConnection.. 
            }
            catch (Exception exc)
            {
                DbCommon.HandleException(exc, o);
            }
            return list;
        }
    }
}
