/*
 * Wraps one item, named by ItemIdentifier, and sends its reads and writes through DbItem,
 * DbItemNote, DbAccountNote, DbItemAccount, DbItemBenchmark and the X9Update and X9Reserve helpers
 * over Conn. The optional UserID is copied into update and note payloads just before they are
 * sent. Many methods catch errors, log them through a fresh DBLogger, and return false or nothing.
 * Others, such as Update, Reserve, Next, GetAccounts, GetInformationNotes and DeleteAccount, let
 * exceptions reach the caller. All three properties are read at call time, so changing them
 * affects every later call.
 */
using System;
using System.Collections.Generic;
using MelsaRia.X9SQL.Query;

namespace MelsaRia.X9SQL
{
    public class X9ItemClient
    {
        #region Property
        /// <summary>
        /// The item every instance method acts on. Update and UpdateQueueInfo write it into the
        /// payload and overwrite any identifier the caller set there. SetItemIndentifier and Next
        /// change it.
        /// </summary>
        public ItemIdentifier ItemIdentifier { get; set; }
        public ConnectionInfo Conn { get; set; }
        /// <summary>
        /// When null, payloads keep their own UserID. When set, the update, note and Accessed
        /// methods overwrite the payload's user with this value.
        /// </summary>
        public int? UserID { get; set; }
        #endregion

        #region Constructors
        public X9ItemClient(ConnectionInfo conn, ItemIdentifier iid)
        {
            this.Conn = conn;
            this.ItemIdentifier = iid;
        }
        public X9ItemClient(string connection, ItemIdentifier iid)
        {
            this.Conn = new ConnectionInfo(connection);
            this.ItemIdentifier = iid;
        }
        public X9ItemClient(string connection, EItemType type, long? id)
        {
            this.Conn = new ConnectionInfo(connection);
            this.ItemIdentifier = new ItemIdentifier(type, id);
        }
        /// <summary>
        /// Starts with an empty identifier, to be filled later by SetItemIndentifier or Next.
        /// </summary>
        public X9ItemClient(ConnectionInfo conn)
        {
            this.Conn = conn;
            this.ItemIdentifier = new ItemIdentifier();
        }
        #endregion

        #region Methods
        /// <summary>
        /// Returns false both when the item is not processing and when the query throws; in the
        /// second case the error is logged.
        /// </summary>
        public bool IsProcessing()
        {
            bool bReturnVal = false;
            DBLogger log = new DBLogger();
            try
            {
                bReturnVal = DbItem.IsProcessing(DbCommon.GetOptions(this.Conn), this.ItemIdentifier);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
            return bReturnVal;
        }

        /// <summary>
        /// Stores the looked-up ID in ReturnItemID of the current identifier even when it is null,
        /// so a miss clears any previous value. Returns true only when a match was found.
        /// Exceptions from DbItem are not caught.
        /// </summary>
        public bool SetItemIndentifier(long returnRef)
        {
            long? id = DbItem.GetReturnItemID(DbCommon.GetOptions(this.Conn), returnRef);
            this.ItemIdentifier.ReturnItemID = id;
            return id != null;
        }

        /// <summary>
        /// Returns true only when the update ran without throwing; any failure is logged under
        /// ManualClose and the method returns false.
        /// </summary>
        public bool ForceClose()
        {
            bool bRetVal = false;
            DBLogger l = new DBLogger();
            try
            {
                ItemUpdateInfo info = new ItemUpdateInfo();
                // it does not matter what status the item has, we are forcing it to go into the Completed queue
                info.Reservation = EReservation.NoRequirement;
                info.ItemStatus = new EItemStatus?(EItemStatus.Completed);
                // Resolves to the ItemUpdateInfo overload, so UserID and ItemIdentifier are filled
                // in there and benchmarks are not ended.
                this.Update(info);
                bRetVal = true;
                // The audit entry is written only after Update returns; an exception skips it and
                // goes to the catch.
                l.LogInformationMessage(this.ItemIdentifier, MelsaRia.X9SQL.EAuditType.ManualClose, null, "Forced item to Completed queue as Exception Complete");
            }
            catch (Exception ex)
            {
                l.LogErrorMessage(ex, this.ItemIdentifier, MelsaRia.X9SQL.EAuditType.ManualClose, null, "Unable to force item to the Completed queue as Exception Complete");
            }
            return bRetVal;
        }

        /// <summary>
        /// True when a new reservation was inserted, or when the item is already held by the same
        /// database user.
        /// </summary>
        public bool Reserve()
        {
            return X9Reserve.ReserveItem(this.Conn, this.ItemIdentifier);
        }

        /// <summary>
        /// X9Reserve.ReleaseItem passes ReleaseAllItemsByUser = true to DbInUse.InUseDelete, unlike
        /// ManuallyReleaseItem.
        /// </summary>
        public void Release()
        {
            X9Reserve.ReleaseItem(this.Conn, this.ItemIdentifier);
        }

        /// <summary>
        /// UserID is overwritten only when set; ItemIdentifier is always overwritten with this
        /// client's identifier.
        /// </summary>
        public void Update(ItemUpdateInfo info)
        {
            if (this.UserID.HasValue)
                info.UserID = this.UserID;

            info.ItemIdentifier = this.ItemIdentifier;
            X9Update.UpdateItem(this.Conn, info);
        }
        /// <summary>
        /// The write happens first. A non-null CloseStatus then ends every benchmark type, so a
        /// write that throws leaves the benchmarks running.
        /// </summary>
        public void Update(ItemUpdateExInfo info)
        {
            info.ItemIdentifier = this.ItemIdentifier;
            if (this.UserID.HasValue)
                info.UserID = this.UserID.Value;
            X9Update.UpdateItem(this.Conn, info);
            if (info.CloseStatus != null)
                this.ItemBenchmarkEndALL();
        }
        /// <summary>
        /// The basic update runs before the extended one, so any benchmark closing happens last. If
        /// the first write throws, the second is never sent.
        /// </summary>
        public void Update(ItemUpdateInfo info, ItemUpdateExInfo infoEx)
        {
            if (this.UserID != null)
            {
                info.UserID = this.UserID;
                infoEx.UserID = UserID.Value;
            }
            this.Update(info);
            this.Update(infoEx);
        }
        /// <summary>
        /// Prepares the payload the same way as Update but writes it through DbItem.SetQueueInfo
        /// instead of X9Update.
        /// </summary>
        public void UpdateQueueInfo(ItemUpdateInfo info)
        {
            if (this.UserID.HasValue)
                info.UserID = this.UserID;

            info.ItemIdentifier = this.ItemIdentifier;
            DbItem.SetQueueInfo(DbCommon.GetOptions(this.Conn), info);
        }

        public void ItemBenchmarkEnd(EBenchmarkType benchType)
        {
            X9ItemClient.ItemBenchmarkEnd(this.ItemIdentifier, benchType);
        }

        /// <summary>
        /// Each call to the static ItemBenchmarkEnd catches and logs its own error, so a failure on
        /// one benchmark type does not stop the others.
        /// </summary>
        public void ItemBenchmarkEndALL()
        {
            foreach (EBenchmarkType value in Enum.GetValues(typeof(EBenchmarkType)))
                this.ItemBenchmarkEnd(value);


        }

        /// <summary>
        /// Uses DbCommon.GetOptions() with no connection, unlike the instance methods that pass
        /// Conn. Errors are logged and not rethrown.
        /// </summary>
        public static void ItemBenchmarkEnd(ItemIdentifier iid, EBenchmarkType benchType)
        {
            DBLogger log = new DBLogger();
            try
            {
                DbItemBenchmark.End(DbCommon.GetOptions(), iid, benchType);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
        }

        public void ItemBenchmarkClear(EBenchmarkType benchType)
        {
            X9ItemClient.ItemBenchmarkClear(this.ItemIdentifier, benchType);
        }

        /// <summary>
        /// Same pattern as ItemBenchmarkEnd: default options, and errors are logged rather than
        /// thrown.
        /// </summary>
        public static void ItemBenchmarkClear(ItemIdentifier iid, EBenchmarkType benchType)
        {
            DBLogger log = new DBLogger();
            try
            {
                DbItemBenchmark.Clear(DbCommon.GetOptions(), iid, benchType);
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex);
            }
        }

        /// <summary>
        /// The caller's criteria object is changed: RequireReservation becomes
        /// RequireNoReservation, so the search asks for an item with no reservation. If no next
        /// item is found, the identifier is unchanged and the method returns false. Otherwise it
        /// returns true once the identifier is swapped, whatever Reserve returns.
        /// </summary>
        public bool Next(ReviewCriteria criteria)
        {
            bool bRetVal = false;
            SqlOptions options = new SqlOptions(this.Conn, new DBLogger("NextItem"));
            if (criteria.Reservation == EReservation.RequireReservation)
                criteria.Reservation = EReservation.RequireNoReservation;

            ItemIdentifier next = DbItem.GetNextItem(options, this.ItemIdentifier, criteria);
            
            if (next.ID != null)
            {
                // The release comes before the swap so that it targets the old item; the
                // reservation comes after, so it targets the new one. Other reservation modes,
                // such as NoRequirement, only swap the identifier.
                if (criteria.Reservation == EReservation.RequireReservation || criteria.Reservation == EReservation.RequireNoReservation)
                {
                    this.Release();
                    this.ItemIdentifier = next;
                    this.Reserve();
                }
                else
                {
                    this.ItemIdentifier = next;
                }
                bRetVal = true;
            }
            return bRetVal;
        }

        /// <summary>
        /// Update(ItemUpdateExInfo) replaces info.UserID with this.UserID whenever that is set, so
        /// the userid argument is kept only when UserID is null.
        /// </summary>
        public void Accessed(int userid)
        {
            DBLogger l = new DBLogger();
            try
            {
                ItemUpdateExInfo info = new ItemUpdateExInfo();
                info.Reservation = EReservation.NoRequirement;
                info.UserID = userid;
                info.AccessedBy = new bool?(true);
                Update(info);
            }
            catch (Exception ex)
            {
                l.LogErrorMessage(ex, "Unable to tag item as Accessed By");
            }
        }

        /// <summary>
        /// A missing UserID is logged as an error and the method returns without throwing.
        /// </summary>
        public void Accessed()
        {
            DBLogger l = new DBLogger();
            if (!UserID.HasValue)
            {
                l.LogErrorMessage(ItemIdentifier, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Unable to tag item as Accessed By. UserID not set in item");
                return;
            }
            Accessed(UserID.Value);
        }

        /// <summary>
        /// Each entry is the note's last-updated short date in the current culture, a space, then
        /// the note text. Exceptions from DbItemNote reach the caller.
        /// </summary>
        public List<string> GetInformationNotes()
        {
            List<ItemNoteInfo> notes = DbItemNote.Get(DbCommon.GetOptions(this.Conn), this.ItemIdentifier);
            List<string> list = new List<string>();
            foreach (ItemNoteInfo n in notes)
            {
                list.Add(string.Format("{0} {1}", n.LastUpdated.Value.ToShortDateString(), n.Note));
            }

            return list;
        }
        /// <summary>
        /// The logger carries the item and the note text as TechyInfo, and ForceTechyInfo is set,
        /// so every log entry includes the note. Returns false both when the update reports no
        /// change and when it throws.
        /// </summary>
        public bool UpdatePostingNote(AccountNoteUpdateInfo uNote)
        {
            bool bRetVal = false;
            DBLogger l = new DBLogger();
            try
            {
                l.Item = this.ItemIdentifier;
                l.TechyInfo = uNote.Note;
                l.ForceTechyInfo = true;
                bRetVal = DbAccountNote.Update(DbCommon.GetOptions(this.Conn), uNote);

                if (bRetVal)
                {
                    l.LogItemInformationMessage(this.ItemIdentifier, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Successfully updated posting note.");
                }
                else
                {
                    l.LogItemInformationMessage(this.ItemIdentifier, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Posting note not updated.");
                }
            }
            catch (Exception ex)
            {
                l.LogErrorMessage(ex, "Unable to update posting note");
            }
            return bRetVal;
        }
        /// <summary>
        /// A null or empty note returns false before any logging or database call. For note "Fixed"
        /// and ID 42, TechyInfo is "Fixed accountNoteID:42".
        /// </summary>
        public bool UpdatePostingNote(string note, long accountNoteID)
        {
            bool bRetVal = false;
            DBLogger l = new DBLogger();
            if (string.IsNullOrEmpty(note) == true)
            {
                return false;
            }
            try
            {
                l.Item = this.ItemIdentifier;
                l.TechyInfo = string.Format("{0} accountNoteID:{1}", note, accountNoteID);
                l.ForceTechyInfo = true;
                AccountNoteUpdateInfo info = new AccountNoteUpdateInfo();
                info.AccountNoteID = accountNoteID;
                info.Note = note;
                bRetVal = DbAccountNote.Update(DbCommon.GetOptions(this.Conn), info);
                if (bRetVal)
                {
                    l.LogItemInformationMessage(this.ItemIdentifier, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Successfully updated posting note.");
                }
                else
                {
                    l.LogItemInformationMessage(this.ItemIdentifier, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Posting note not updated.");
                }
            }
            catch (Exception ex)
            {
                l.LogErrorMessage(ex, "Unable to update posting note");
            }
            return bRetVal;
        }
        /// <summary>
        /// A null identifier throws a plain Exception. Otherwise the delete is keyed only by the
        /// identifier.
        /// </summary>
        public bool DeleteAccount()
        {
            if (this.ItemIdentifier == null)
                throw new Exception("Item identifier not set");

            return DbItemAccount.DeleteAccount(DbCommon.GetOptions(this.Conn), this.ItemIdentifier);
        }
        /// <summary>
        /// The account row ID is resolved from account and accountType first. If there is no match,
        /// it returns false without deleting. The same options are reused for both calls.
        /// </summary>
        public bool DeleteAccount(string account, string accountType)
        {
            if (this.ItemIdentifier == null)
                throw new Exception("Item identifier not set");

            SqlOptions options = DbCommon.GetOptions(this.Conn);


            long? id = DbItemAccount.GetItemAccountID(options, this.ItemIdentifier, account, accountType);
            if (id.HasValue == false)
                return false;
            
            return DbItemAccount.DeleteAccount(options, this.ItemIdentifier, id.Value);
        }
        /// <summary>
        /// A null or empty note returns false at once. The note's UserID is set only when this
        /// client has one.
        /// </summary>
        public bool AddNote(string note)
        {
            bool bRetVal = false;
            DBLogger l = new DBLogger();
            if (string.IsNullOrEmpty(note) == true)
            {
                return false;
            }

            try
            {
                l.Item = this.ItemIdentifier;
                l.TechyInfo = note;
                l.ForceTechyInfo = true;

                SqlOptions options = DbCommon.GetOptions(this.Conn);
                ItemNoteInfo info = new ItemNoteInfo();
                if (UserID != null)
                    info.UserID = UserID.Value;
                info.ItemIdentifier = this.ItemIdentifier;
                info.Note = note;
                bRetVal = DbItemNote.Add(options, info);

                if (bRetVal)
                {
                    l.LogItemInformationMessage(this.ItemIdentifier, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Successfully added information note.");
                }
                else
                {
                    l.LogItemInformationMessage(this.ItemIdentifier, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Information note not added.");
                }
            }
            catch (Exception ex)
            {
                l.LogErrorMessage(ex, "Unable add information note");
            }
            return bRetVal;
        }
        /// <summary>
        /// Same flow as AddNote, but it updates the existing note identified by itemNoteID through
        /// DbItemNote.Update.
        /// </summary>
        public bool UpdateItemNote(string note, long itemNoteID)
        {
            bool bRetVal = false;
            if (string.IsNullOrEmpty(note) == true)
            {
                return false;
            }
            DBLogger l = new DBLogger();
            try
            {
                l.Item = this.ItemIdentifier;
                l.TechyInfo = string.Format("{0} itemNoteID:{1}", note, itemNoteID);
                l.ForceTechyInfo = true;

                SqlOptions options = DbCommon.GetOptions(this.Conn);

                ItemNoteInfo info = new ItemNoteInfo();
                if (UserID != null)
                    info.UserID = UserID.Value;
                info.ItemIdentifier = this.ItemIdentifier;
                info.Note = note;
                info.ItemNoteID = itemNoteID;

                bRetVal = DbItemNote.Update(options, info);

                if (bRetVal)
                {
                    l.LogItemInformationMessage(this.ItemIdentifier, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Successfully updated posting note.");
                }
                else
                {
                    l.LogItemInformationMessage(this.ItemIdentifier, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Posting note not updated.");
                }
            }
            catch (Exception ex)
            {
                l.LogErrorMessage(ex, "Unable update posting note");
            }
            return bRetVal;
        }
        /// <summary>
        /// The fields list is passed straight through to select detail fields. Exceptions are not
        /// caught.
        /// </summary>
        public List<ItemAccountInfo> GetAccounts(List<EItemDetailField> fields)
        {
            return DbItemAccount.Get(DbCommon.GetOptions(Conn), this.ItemIdentifier, fields);
        }
        /// <summary>
        /// Acts on the iid argument, not on this client's ItemIdentifier, but still uses Conn.
        /// Errors are logged, not thrown.
        /// </summary>
        public void ClearFieldsForRematch(ItemIdentifier iid)
        {
            DBLogger l = new DBLogger();
            try
            {
                DbItem.ClearFieldsForRematch(DbCommon.GetOptions(this.Conn), iid);
            }
            catch (Exception ex)
            {
                l.LogErrorMessage(ex, "Unable to clear match fields");
            }
        }

        #endregion
    }
}
