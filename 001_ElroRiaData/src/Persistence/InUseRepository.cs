/*
 * Reads, adds and releases item reservations through stored procedures, opening a new
 * SqlDatabaseProvider on the base connection string for each call. Get reads who holds one item.
 * Add reserves one item and, when the procedure reports a duplicate key, calls Get to decide
 * whether the existing holder is the caller. AddForBatch and AddForTransaction reserve groups of
 * items and return a count read from an output parameter. Delete releases by item, batch or
 * transaction, and the two stale methods find or remove reservations older than a cutoff in
 * minutes. Exceptions are caught and passed to SqlDatabaseProvider.HandleException, except in
 * AddForTransaction, which logs them itself.
 */
using ElroRia.Data.Models;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using System;
using System.Collections.Generic;
using System.Data;
using ElroRia.Data.DataAccess;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Each public method builds its own command and provider, so no state passes between calls
    /// except the Log instance.
    /// </summary>
    internal class InUseRepository : BaseRepository
    {
        #region Constructors

        public InUseRepository(string connectionString) : base(connectionString)
        {
        }
        /// <summary>
        /// With this constructor the connection string is whatever the base class supplies by
        /// default.
        /// </summary>
        public InUseRepository( )
        {
        }

        #endregion Constructors

        #region Private Const fields
        private const string GetProcedure = "spInUseGetReservation";

        private const string AddProcedure = "spInUseAdd";

        private const string DeleteProcedure = "spInUseDelete";

        private const string DeleteProcedureStale = "spInUseDeleteStale";

        /// <summary>
        /// Despite its name, this procedure is the one GetStaleReservations uses to list
        /// reservations older than a cutoff.
        /// </summary>
        private const string IsIdleProcedure = "spInUseIsIdle";

        private const string AddForBatchProcedure = "spInUseAddForBatch";

        private const string AddForTransactionProcedure = "spInUseAddForTransaction";

        #endregion Private Const fields

        #region private fields
        /// <summary>
        /// Created on first read of Log and then reused, so a Subject set by one method stays on it
        /// for later calls that use Log.
        /// </summary>
        private Logger _Log;
        #endregion private fields

        #region Public Properties
        public Logger Log
        {
            get
            {
                if (_Log == null)
                    _Log = new Logger();

                return _Log;
            }
            set { _Log = value; }
        }
        #endregion Public Properties

        #region Methods
        // This method returns a Reservation with an indication of whether the item is reserved
        // and, if it is, when and by whom.
        public Reservation Get(long? itemId)
        {
            // Reserved starts false, so a missing row, or an error the handler absorbs, returns an
            // unreserved result.
            Reservation lReservation = new Reservation();

            lReservation.Reserved = false;

            try
            {

                using (var db = new SqlDatabaseProvider(ConnectionString))
                {
                    db.Log = Log;
                    db.CreateCommand(GetProcedure, CommandType.StoredProcedure);

                    db.AddParameter(SqlParameterEx.CreateAsBigInt("@ItemId", itemId, ParameterDirection.Input));

                    using (var reader = db.ExecuteReader())
                    {
                        // Only the first row is read; any further rows for the same item are
                        // ignored.
                        if (reader.Read())
                        {

                            lReservation.Reserved = true;
                            lReservation.ReservationDateTime = reader.GetDateTimeOrNull("DateInUse");
                            lReservation.UserId = reader.GetIntOrNull("UserId");
                            lReservation.UserName = reader.GetStringOrEmpty("Name");
                        }
                    }
                }
                
            }
            catch (Exception ex)
            {
                SqlDatabaseProvider.HandleException(ex, Log);
            }

            return lReservation;
        }

        public bool Add(Reservation r)
        {
            // Starts true; only a missing or non-positive output id, or a duplicate held by
            // another user, turns it false.
            bool result = true;

            Logger log = new Logger(AuditType.Reservation);

            try
            {
                log.Subject = "Add Reservation";

                // The current user is filled in before logging and before the insert, and it is
                // written back into r, so the caller sees it.
                if (!r.UserId.HasValue)
                    r.UserId = new UserManager(ConnectionString).GetCurrentUserId();

                log.ItemId = r.ItemId;
                log.UserID = r.UserId;

                bool duplicateItemReservation = false;
                using (var db = new SqlDatabaseProvider(ConnectionString))
                {
                    // With duplicate-key handling on, a key clash comes back as a result of -2
                    // instead of an exception, which the check below relies on.
                    db.HandleDuplicateKey = true;
                    db.Log = Log;
                    db.CreateCommand(AddProcedure, CommandType.StoredProcedure);
                    db.AddParameter(SqlParameterEx.CreateAsInt("@UserId", r.UserId, ParameterDirection.Input));
                    db.AddParameter(SqlParameterEx.CreateAsBigInt("@ItemId", r.ItemId, ParameterDirection.Input));

                    // This output parameter is read back as "@Id" after execution to confirm a row
                    // was created.
                    db.AddParameter(SqlParameterEx.IDParamAsLong());

                    long? lResult = db.ExecuteNonQuery();

                    if (lResult == -2)
                        duplicateItemReservation = true;

                    // A non-negative result means the insert ran, so the new id must be positive
                    // for the call to count as a success.
                    if (lResult != null && lResult >= 0)
                    {
                        long? idReserved = db.OutputAsLong("@Id");
                        if ((idReserved == null) || (idReserved <= 0))
                        {
                            result = false;
                        }
                    }
                }

                // If the reservation wasn't added, it is either because the item is already reserved,
                // or because there was an error.

                if (duplicateItemReservation)
                {
                    // On a duplicate, the current holder is read back. For example, if user 7 adds
                    // item 42 already held by user 7, the result is true; if user 9 holds it, the
                    // result is false. Reserving an item you already hold therefore succeeds.
                    var reserved = this.Get(r.ItemId);
                    result = (reserved.UserId == r.UserId);
                }


            }
            catch (Exception ex)
            {
                SqlDatabaseProvider.HandleException(ex, Log);
            }

            return result;

        }

        public int AddForBatch(Reservation reservation)
        {
            int nAdded = 0;
            Logger log = new Logger(AuditType.Reservation);

            // This check sits outside the try block, so the exception reaches the caller instead
            // of the handler.
            if (!reservation.BatchId.HasValue)
                throw new ArgumentNullException("The batch to reserve items for must be specified.  Cannot reserve items.");

            try
            {
                log.Subject = "Add Reservation for Batch";

                if (!reservation.UserId.HasValue)
                    reservation.UserId = new UserManager(ConnectionString).GetCurrentUserId();

                log.BatchId = reservation.BatchId.GetValueOrDefault();
                log.UserID = reservation.UserId;

                using (var db = new SqlDatabaseProvider(ConnectionString))
                {
                    db.CreateCommand(AddForBatchProcedure, CommandType.StoredProcedure);

                    // If no command was created, nothing runs and the method returns 0.
                    if (db.Command != null)
                    {
                        db.AddParameter("@UserId", DbType.Int32, reservation.UserId.GetValueOrDefault(), ParameterDirection.Input);
                        db.AddParameter("@BatchId", DbType.Int64, reservation.BatchId.Value, ParameterDirection.Input);
                        // The output parameter is seeded with 0 and holds the number of rows the
                        // procedure reports inserting.
                        db.AddParameter("@inserted", DbType.Int32, nAdded, ParameterDirection.Output);

                        // The command is executed directly instead of through db.ExecuteNonQuery,
                        // and the count comes from the output parameter, not from affected rows.
                        db.Command.ExecuteNonQuery();

                        nAdded = (int)((IDbDataParameter)db.Command.Parameters["@inserted"]).Value;
                    }
                }
            }
            catch (Exception ex)
            {
                SqlDatabaseProvider.HandleException(ex, Log);
            }

            return nAdded;
        }

        public int AddForTransaction(long transactionId, int userId)
        {
            int nAdded = 0;
            Logger log = new Logger(AuditType.Reservation);

            log.Subject = "Add Reservation for Transaction";
            log.UserID = userId;

            try
            {
                // This check is inside the try block, so a transaction id or user id of 0 is
                // caught and logged below, and the method returns 0 without touching the database.
                if (transactionId <= 0 || userId <= 0)
                    throw new ArgumentException("The transaction id and user id must be specified " +
                        "in order to reserve items in a transaction.");

                using (var db = new SqlDatabaseProvider(ConnectionString))
                {
                    db.CreateCommand(AddForTransactionProcedure, CommandType.StoredProcedure);

                    if (db.Command != null)
                    {
                        db.AddParameter("@UserId", DbType.Int32, userId, ParameterDirection.Input);
                        db.AddParameter("@TransactionId", DbType.Int64, transactionId, ParameterDirection.Input);
                        db.AddParameter("@inserted", DbType.Int32, nAdded, ParameterDirection.Output);

                        db.Command.ExecuteNonQuery();

                        nAdded = (int)((IDbDataParameter)db.Command.Parameters["@inserted"]).Value;
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors here are only logged, so any failure returns the count as it stood,
                // normally 0.
                log.LogErrorMessage(ex, $"Cannot reserve items in transaction (transaction id {transactionId} user id {userId}");
            }

            return nAdded;
        }

        public void Delete(Reservation r)
        {
            Logger log = new Logger(AuditType.Reservation);

            log.UserID = r.UserId;
            log.Subject = "Release item reservation";

            if (r.ItemId.HasValue)
            {
                log.ItemID = r.ItemId;
            }

            if (r.BatchId.HasValue)
            {
                log.BatchId = r.BatchId;
            }

            // This message is written before a missing user id is resolved, so it can carry a null
            // UserID.
            log.LogInformationMessage($"Release item reservation(s) for user. Reservation type: {r.RelType}");

            try
            {
                if (!r.UserId.HasValue)
                    r.UserId = new UserManager(ConnectionString).GetCurrentUserId();

                using (var db = new SqlDatabaseProvider(ConnectionString))
                {
                    // Unlike the other methods, the provider logs through this audit logger
                    // instead of the shared Log property.
                    db.Log = log;
                    db.CreateCommand(DeleteProcedure, CommandType.StoredProcedure);

                    // All five parameters are always sent, including ids that are null on r. The
                    // integer value of RelType is sent alongside them.
                    db.AddParameter(SqlParameterEx.CreateAsInt("@UserID", r.UserId, ParameterDirection.Input));
                    db.AddParameter(SqlParameterEx.CreateAsBigInt("@ItemID", r.ItemId, ParameterDirection.Input));
                    db.AddParameter(SqlParameterEx.CreateAsInt("@ReleaseType", (int)r.RelType, ParameterDirection.Input));
                    db.AddParameter(SqlParameterEx.CreateAsBigInt("@BatchId", r.BatchId, ParameterDirection.Input));
                    db.AddParameter(SqlParameterEx.CreateAsBigInt("@TransactionId", r.TransactionId, ParameterDirection.Input));

                    db.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                SqlDatabaseProvider.HandleException(ex, log,
                    $"Error releasing item(s) for user {r.UserId}. Release type {r.RelType}. (Error: {ex.Message})");
            }
        }

        public List<Reservation> GetStaleReservations(int nMinsToHoldReservation)
        {
            var reservationList = new List<Reservation>();
            Log.Subject = "Get Stale Reservations";

            try
            {
                // The cutoff is local time minus the hold period. For example, 30 minutes at 10:00
                // gives 09:30.
                DateTime oldDateTime = DateTime.Now.AddMinutes(-1 * nMinsToHoldReservation);

                using (var db = new SqlDatabaseProvider(ConnectionString))
                {
                    db.Log = Log;
                    db.CreateCommand(IsIdleProcedure, CommandType.StoredProcedure);

                    db.AddParameter(SqlParameterEx.CreateAsDateTime("@OldDateTime", oldDateTime));

                    using (var reader = db.ExecuteReader())
                    {
                        // Each returned row becomes a reservation marked as reserved. No rows
                        // gives an empty list, never null.
                        while (reader.Read())
                        {
                            var reservation = new Reservation();
                            reservation.Reserved = true;
                            reservation.ReservationDateTime = reader.GetDateTimeOrNull("DateInUse");
                            reservation.UserId = reader.GetIntOrNull("UserId");
                            reservation.UserName = reader.GetStringOrEmpty("Name");
                            reservation.ItemId = reader.GetLongOrNull("ItemId");
                            reservationList.Add(reservation);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                SqlDatabaseProvider.HandleException(ex, Log);
            }

            return reservationList;
        }

        /// <summary>
        /// Deletes any reservations created before [currenttime] - [nMinsToHoldReservation].
        /// Returns the number of reservations that were deleted
        /// </summary>
        /// <param name="nMinsToHoldReservation"></param>
        /// <returns></returns>
        public long DeleteStaleReservations(int nMinsToHoldReservation)
        {

            // Nullable because the provider's ExecuteNonQuery returns long?; it is reduced to 0 on
            // return.
            long? iRowsDeleted = 0;
            try
            {
                Log.Subject = "Delete Stale Reservations";

                // Same local-time cutoff as GetStaleReservations, so both methods agree on which
                // reservations count as stale for a given number of minutes.
                DateTime oldDateTime = DateTime.Now.AddMinutes(-1 * nMinsToHoldReservation);

                using (var db = new SqlDatabaseProvider(ConnectionString))
                {
                    db.Log = Log;
                    db.CreateCommand(DeleteProcedureStale, CommandType.StoredProcedure);

                    db.AddParameter(SqlParameterEx.CreateAsDateTime("@OldDateTime", oldDateTime));

                    // The value the provider returns from ExecuteNonQuery is taken as the number
                    // of reservations removed.
                    iRowsDeleted = db.ExecuteNonQuery();
                }
            }
            catch (AmcException ae)
            {
                // AmcException is rethrown with its Result code kept and added to the message, so
                // it reaches the caller rather than the general handler.
                throw new AmcException(ae.Result, $"Error deleting stale item reservations {ae.Result}. {ae.Message}");
            }
            catch (Exception ex)
            {
                SqlDatabaseProvider.HandleException(ex, Log);
            }

            // A null result, or one left unset because an exception was handled, is returned as 0.
            return iRowsDeleted.GetValueOrDefault(0);


        }
        #endregion Methods
    }
}
