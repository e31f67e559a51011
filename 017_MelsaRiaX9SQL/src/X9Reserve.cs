/*
 * Manages item reservations (in-use records) through DbInUse: reserving, releasing, looking up the
 * holder, and sweeping stale ones. Each method builds its own SqlOptions, from the given
 * ConnectionInfo or from the default constructor for the sweep, with its own DBLogger. ReserveItem
 * and ReleaseItem are the pair that X9ItemClient and X9ReturnClient wrap around writes.
 * ReleaseStaleReservations runs in two phases, each bounded by
 * X9Settings.MinutesToHoldItemReservation.
 */
using System;
using System.Collections.Generic;

namespace MelsaRia.X9SQL
{
    public class X9Reserve
    {
        /// <summary>
        /// If the insert fails, the holder of the existing reservation is compared with the current
        /// database user. Example: user 7 holds the item, the insert returns false, and the holder
        /// and current user are both 7, so the result is true. No exceptions are caught here.
        /// </summary>
        public static bool ReserveItem(ConnectionInfo conn, ItemIdentifier item)
        {
            bool bRetVal = false;

            DbInUse.Params param = new DbInUse.Params();
            param.Item = item;

            SqlOptions options = new SqlOptions(conn);
            options.Log = new DBLogger("Reserve Item");

            bRetVal = DbInUse.InUseInsert(options, param);
            if (bRetVal == false)
            {
                int? reservationUserID = DbInUse.GetReservationUserID(options, param);
                int? userID = DbUser.GetUserID(options);
                // The explicit null check matters because the lifted == on two null int? values is
                // true; without it, an unknown holder and an unknown user would count as a match.
                if ((reservationUserID != null) && (reservationUserID == userID))
                {
                    bRetVal = true;
                }
            }

            return bRetVal;
        }

        /// <summary>
        /// No catch here. X9ReturnClient callers run this in a finally block, so an exception from
        /// it can replace one thrown by their update.
        /// </summary>
        public static void ReleaseItem(ConnectionInfo conn, ItemIdentifier item)
        {
            DbInUse.Params param = new DbInUse.Params();
            param.Item = item;
            param.ReleaseAllItemsByUser = true;

            SqlOptions options = new SqlOptions(conn);
            options.Log = new DBLogger();
            DbInUse.InUseDelete(options, param);
        }
        /// <summary>
        /// Uses an empty identifier with ReleaseAllItemsByUser set, so the item passed to DbInUse
        /// carries no ID.
        /// </summary>
        public static void ReleaseItemsForCurrentUser(ConnectionInfo conn)
        {
            ItemIdentifier item = new ItemIdentifier();
            DbInUse.Params param = new DbInUse.Params();
            param.Item = item;
            param.ReleaseAllItemsByUser = true;

            SqlOptions options = new SqlOptions(conn);
            options.Log = new DBLogger();
            DbInUse.InUseDelete(options, param);

        }
        /// <summary>
        /// Created before the try so the catch can log through options.Log. ReleaseAllItemsByUser
        /// is false here, and failures return false instead of throwing.
        /// </summary>
        public static bool ManuallyReleaseItem(ConnectionInfo conn, ItemIdentifier iid)
        {
            bool bRetVal = false;
            SqlOptions options = new SqlOptions(conn);
            try
            {
                options.Log = new DBLogger("Release Item");

                DbInUse.Params param = new DbInUse.Params();
                param.Item = iid;
                param.ReleaseAllItemsByUser = false;

                DbInUse.InUseDelete(options, param);

                options.Log.LogInformationMessage(iid, MelsaRia.X9SQL.EAuditType.Navigation, null, "Manually released item");

                bRetVal = true;

            }
            catch (Exception ex)
            {
                bRetVal = false;
                options.Log.LogErrorMessage(ex,
                    iid, MelsaRia.X9SQL.EAuditType.Navigation, null,
                    "Unable to manually release item.");
            }
            return bRetVal;
        }

        /// <summary>
        /// Returns an empty string when the lookup throws; the error is logged against the item.
        /// </summary>
        public static string GetReservationUserName(ConnectionInfo conn, ItemIdentifier item)
        {
            string retVal = "";

            SqlOptions options = new SqlOptions(conn);
            options.Log = new DBLogger("Reservation");
            try
            {
                DbInUse.Params param = new DbInUse.Params();
                param.Item = item;
                retVal = DbInUse.GetReservationUserName(options, param);
            }
            catch (Exception ex)
            {
                options.Log.LogErrorMessage(ex, item, MelsaRia.X9SQL.EAuditType.GeneralItem, null,
                    "Unable to get current reservation name.");
            }

            return retVal;
        }
        /// <summary>
        /// On failure the freshly constructed empty ReservationInfo is returned.
        /// </summary>
        public static ReservationInfo GetReservation(ConnectionInfo conn, ItemIdentifier item)
        {
            ReservationInfo retVal = new ReservationInfo();

            SqlOptions options = new SqlOptions(conn);
            options.Log = new DBLogger("Reservation");
            try
            {
                DbInUse.Params param = new DbInUse.Params();
                param.Item = item;
                retVal = DbInUse.Get(options, param);
            }
            catch (Exception ex)
            {
                options.Log.LogErrorMessage(ex, item, MelsaRia.X9SQL.EAuditType.GeneralItem, null,
                    "Unable to get current reservation.");
            }

            return retVal;
        }
        /// <summary>
        /// Phase one releases each reservation older than the hold time one by one, with its
        /// bundle, CLID and file IDs. An inner try keeps one failure from stopping the rest. Phase
        /// two bulk-deletes rows older than the hold time plus 2 minutes; with a 30-minute hold,
        /// that cut-off is 32. The phases have separate try blocks, so phase two runs even if phase
        /// one fails.
        /// </summary>
        public static void ReleaseStaleReservations()
        {
            SqlOptions options = new SqlOptions();
            options.Log = new DBLogger();

            try
            {
                List<ReservationInfo> deletedUserResInfo = DbInUse.GetStaleReservations(options, X9Settings.MinutesToHoldItemReservation);
                if (deletedUserResInfo.Count > 0)
                {
                    foreach (ReservationInfo resInfo in deletedUserResInfo)
                    {
                        DbInUse.Params p = new DbInUse.Params();
                        p.Item = resInfo.Item;
                        p.BundleID = resInfo.BundleID;
                        p.CLID = resInfo.CLID;
                        p.FileID = resInfo.FileID;
                        p.ReleaseAllItemsByUser = false;
                        try
                        {
                            DbInUse.InUseDelete(options, p);

                            // Invalid item types are released but get no audit message. For
                            // others, the type name goes through StringEx.InsertSpacesBeforeCaps
                            // and is lowercased for the message.
                            if (resInfo.Item.ItemType != EItemType.Invalid)
                            {
                                options.Log.LogInformationMessage(resInfo.Item,
                                    MelsaRia.X9SQL.EAuditType.ReleaseItem, null,
                                    string.Format("System released stale reservation for {0}",
                                    MelsaRia.Internal.Extensions.StringEx.InsertSpacesBeforeCaps(resInfo.Item.ItemType.ToString()).ToLower()));
                            }
                        }
                        catch (Exception x)
                        {
                            options.Log.LogErrorMessage(x, resInfo.Item, MelsaRia.X9SQL.EAuditType.ReleaseItem, null, "Error releasing stale reservation");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                options.Log.LogErrorMessage(ex, "Error releasing stale user reserverations.");
            }

            try
            {
                int nNumDeleted = DbInUse.DeleteStaleReservations(options, X9Settings.MinutesToHoldItemReservation + 2);
                if (nNumDeleted > 0)
                {
                    options.Log.LogInformationMessage(string.Format("Deleted {0} stale reservations", nNumDeleted));
                }
            }
            catch (Exception ex)
            {
                options.Log.LogErrorMessage(ex, "Error releasing stale user reserverations.");
            }


        }
    }
}
