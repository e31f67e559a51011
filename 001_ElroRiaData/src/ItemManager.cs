/*
 * Reserves and releases items for users through InUseRepository, and reads who holds a
 * reservation. Public methods build a Reservation-type Logger and delegate to private overloads,
 * which set up a Reservation and call the repository. Failures are caught and logged rather than
 * thrown, so callers see false, an empty reservation or an empty name instead of an exception.
 * Release calls without a user id resolve the current user through UserManager, and
 * ReleaseStaleReservations purges reservations older than the configured hold time.
 */
using System;
using System.Configuration;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;

namespace ElroRia.Data
{
    public class ItemManager
    {
        /// <summary>
        /// Reads MinutesToHoldItemReservation from app settings and falls back to 30 when the value
        /// is missing or not an integer.
        /// </summary>
        public static int MinutesToHoldItemReservation
        {
            get
            {
                int minutes = 30; //default
                if (int.TryParse(ConfigurationManager.AppSettings["MinutesToHoldItemReservation"], out minutes))
                {
                    return minutes;
                }
                return 30;
            }
        }

        /// <summary>
        /// Returns false, after logging, if the reservation could not be made.
        /// </summary>
        public static bool ReserveItem(long itemId, int? userId = null)
        {
            var log = new Logger(AuditType.Reservation);
            log.UserID = userId;
            var reserved = false;
            try
            {
                log.ItemId = itemId;
                reserved = ReserveItem(itemId, log, userId);
            }
            catch (Exception exc)
            {
                log.LogErrorMessage(exc, "Unable to reserve item");
            }
            return reserved;
        }

        public static bool ReserveItemsByBatch(long batchId, Logger log, int? userId = null)
        {
            bool reserved = false;
            try
            {
                // Thrown inside the try, so a non-positive batch id is logged and gives false. The
                // log argument must not be null, since it is used here and in the catch.
                if (batchId <= 0) throw new ArgumentNullException(nameof(batchId),
                    "Batch id must be specified to reserve items in batch.");
                log.BatchId = batchId;
                log.UserID = userId;
             
                var reservation = new Reservation
                {
                    BatchId = batchId,
                    UserId = userId,
                };
                var _reservationRepo = new InUseRepository();
                _reservationRepo.Log = log;
                // Success means the repository reported at least one reservation added for the
                // batch.
                if (_reservationRepo.AddForBatch(reservation) > 0)
                {
                    reserved = true;
                }
            }
            catch (Exception exc)
            {
                log.LogErrorMessage(exc,
                    $"Unable to reserve items in batch. Error: {exc.Message}.");
            }
            return reserved;
        }

        /// <summary>
        ///     Reserves an item for use by the user
        /// </summary>
        /// <param name="transactionId">Transactionid of transaction</param>
        /// <param name="userId">UserId of user for whom to reserve the items</param>
        /// <returns>Bool indicating success reserving the items in the trasnaction</returns>
        public static bool ReserveItemsByTransaction(long transactionId, int userId)
        {
            bool reserved = false;
            var log = new Logger(AuditType.Reservation);
            log.UserID = userId;
            try
            {
                // Both ids must be positive; otherwise the error is logged and false is returned.
                if (transactionId <= 0 || userId <= 0)
                    throw new ArgumentException(nameof(transactionId),
                        "Transaction id and user id must be specified to reserve items in transaction.");

                var _reservationRepo = new InUseRepository();
                if (_reservationRepo.AddForTransaction(transactionId, userId) > 0)
                {
                    reserved = true;
                }
            }
            catch (Exception exc)
            {
                log.LogErrorMessage(exc,
                    $"Unable to reserve items in transaction (transaction id {transactionId})");
            }
            return reserved;
        }

        private static bool ReserveItem(long itemId, Logger log, int? userId = null)
        {
            var reserved = false;
            try
            {
                log.ItemId = itemId;
                log.UserID = userId;
                // The logger's audit type is set to Reservation even when the caller passed a
                // logger set up for something else.
                log.AuditType = AuditType.Reservation;

                var reservation = new Reservation
                {
                    ItemId = itemId,
                    UserId = userId
                };

                var _reservationRepo = new InUseRepository();
                _reservationRepo.Log = log;
                reserved = _reservationRepo.Add(reservation);
            }
            catch (Exception exc)
            {
                log.LogErrorMessage(exc, "Unable to reserve item");
            }

            return reserved;
        }

        public static void ReleaseAll()
        {
            // With a null user id, the private overload resolves the current user before deleting.
            ReleaseItem(null, Reservation.ReleaseType.AllItems, new Logger());
        }

        public static void ReleaseItem(Item item, Reservation.ReleaseType relType = Reservation.ReleaseType.SingleItemByUser,
            int? userId = null)
        {
            // item must not be null; it is dereferenced here outside any try.
            ReleaseItem(item.Id, relType, userId);
        }

        public static void ReleaseItem(long itemId, Reservation.ReleaseType relType, int? userId = null)
        {
            var log = new Logger(AuditType.Reservation);
            log.ItemId = itemId;
            log.UserID = userId;
            ReleaseItem(itemId, relType, log, null, userId);
        }

        public static void ReleaseBatch(long batchId, int? userId = null)
        {
            var log = new Logger(AuditType.Reservation);
            log.UserID = userId;
            log.BatchId = batchId;

            ReleaseItem(null, Reservation.ReleaseType.AllItemsByBatch, log, batchId, userId);
        }

        public static void ReleaseItemsForCurrentUser()
        {
            // Passing no user id makes the release apply to the current user from UserManager.
            ReleaseItem(null, Reservation.ReleaseType.AllItemsByUser, new Logger());
        }

        public static void ReleaseItemsForUser(int userId)
        {
            ReleaseItem(null, Reservation.ReleaseType.AllItemsByUser, new Logger(), null, userId);
        }

        public static void ReleaseItemsInTransaction( long transactionId, int? userId = null)
        {
            ReleaseItem(null, Reservation.ReleaseType.AllItemsByTransaction, new Logger(), null, userId, transactionId);
        }


        public static string GetReservationUserName(Item item)
        {
            var reservation = "";

            var log = new Logger(AuditType.Reservation);
            try
            {
                // Any exception while fetching the reservation or reading its name is logged, and
                // an empty string is returned.
                reservation = GetReservation(item).UserName;
            }
            catch (Exception exc)
            {
                log.LogErrorMessage(exc, "Unable to get current reservation name.");
            }

            return reservation;
        }

        public static Reservation GetReservation(Item item)
        {
            return GetReservation(item.Id);
        }

        public static Reservation GetReservation(long itemId)
        {
            var log = new Logger(AuditType.Reservation);
            // An empty Reservation is returned if the lookup fails.
            var _reservation = new Reservation();
            try
            {
                log.ItemId = itemId;
                _reservation = GetReservation(itemId, log);
            }
            catch (Exception exc)
            {
                log.LogErrorMessage(exc, "Unable to locate item reservation");
            }

            return _reservation;
        }

        private static Reservation GetReservation(long itemId, Logger log)
        {
            var resInfo = new Reservation();
            try
            {
                log.ItemId = itemId;
                log.AuditType = AuditType.Reservation;

                var _reservationRepo = new InUseRepository();
                _reservationRepo.Log = log;
                resInfo = _reservationRepo.Get(itemId);
            }
            catch (Exception exc)
            {
                log.LogErrorMessage(exc, "Unable to reserve item.");
            }
            return resInfo;
        }

        private static void ReleaseItem(long? itemId, Reservation.ReleaseType relType, Logger log, long? batchId = null, int? userId = null,
            long? transactionId = null)
        {
            try
            {
                // Each release type needs its matching id: single-item types need itemId,
                // AllItemsByBatch needs batchId and AllItemsByTransaction needs transactionId. A
                // missing id is thrown here, caught below and only logged, so the caller cannot
                // tell that the release did not happen.
                if (itemId == null && (relType == Reservation.ReleaseType.SingleItem ||
                    relType == Reservation.ReleaseType.SingleItemByUser))
                    throw new Exception("Item id is null");

                if (batchId == null && relType == Reservation.ReleaseType.AllItemsByBatch)
                    throw new Exception("Batch id must be specified to release all items in batch.");

                if (transactionId == null && relType == Reservation.ReleaseType.AllItemsByTransaction)
                    throw new Exception("Transaction id must be specified to release all items in transaction.");

                if (log == null)
                {
                    log = new Logger();
                }
                // Overwrites the logger's item id, with null for group releases, so the audit
                // entries match this call.
                log.ItemId = itemId;
                log.AuditType = AuditType.Reservation;
                log.UserID = userId;

                var reservation = new Reservation
                {
                    ItemId = itemId,
                    RelType = relType,
                    BatchId = batchId,
                    TransactionId = transactionId
                };

                reservation.RelType = relType;
                // A null userId means the current user, so every release, including AllItems,
                // carries a user id.
                if (userId == null)
                {
                    var UserManager = new UserManager();
                    reservation.UserId = UserManager.GetCurrentUserId();
                }
                else
                {
                    reservation.UserId = userId;
                }

                var _reservationRepo = new InUseRepository();
                _reservationRepo.Log = log;
                _reservationRepo.Delete(reservation);
            }
            catch (Exception exc)
            {
                log.LogErrorMessage(exc, "Unable to release item(s)");
            }
        }
        public static void ReleaseStaleReservations(int? thresholdMinutes = null)
        {
            var log = new Logger(AuditType.Reservation);
            var _reservationRepo = new InUseRepository();

            // An explicit threshold overrides the configured hold time.
            var minutes = thresholdMinutes == null ? MinutesToHoldItemReservation : thresholdMinutes.Value;

            log.TechyInfo = $"Minutes to hold reservation:{minutes} ";

            try
            {
                // Two extra minutes are added as a margin, so with the default of 30 only
                // reservations older than 32 minutes are deleted.
                var deleteCount = _reservationRepo.DeleteStaleReservations(minutes + 2);
                // An information entry is written only when something was deleted.
                if (deleteCount > 0)
                {
                    log.LogInformationMessage(
                        $"Deleted {deleteCount} stale item reservations older than {minutes + 2} minutes");
                }
            }
            catch (Exception exc)
            {
                log.LogErrorMessage(exc, "Error releasing stale user item reservations.");
            }
        }
    }
}
