/*
 * Static entry points that change return-related fields of one item, or of every item in a file,
 * each opening a ConnectionInfo from a connection string. Single-item changes reserve the item,
 * call X9Update.UpdateItem, and release in a finally block, so the reservation is dropped even
 * when the write throws. MarkItemForReturn and UnmarkItemForReturn log and return false instead of
 * throwing. File-wide changes go through X9Update.UpdateItemsInFile with no reservation.
 */
using System;
using MelsaRia.X9SQL.Query;

namespace MelsaRia.X9SQL
{
    public static class X9ReturnClient
    {
        /// <summary>
        /// A null code formats as empty: ('R', "12") gives "R12", and (null, "12") gives "12".
        /// </summary>
        internal static string GetKey(char? code, string catCode)
        {
            return string.Format("{0}{1}", code, catCode);
        }

        /// <summary>
        /// When another user holds the item the reservation fails and nothing is written: this and
        /// the three methods below throw an X9Exception (ItemAlreadyReserved).
        /// </summary>
        public static void MarkReturnItemForReturn(string strConn, long nReturnItemID)
        {
            ConnectionInfo conn = new ConnectionInfo(strConn);

            ItemUpdateInfo info = new ItemUpdateInfo();
            // The ID goes on the payload's own identifier; the separate iid below is used only for
            // reserving and releasing.
            info.ItemIdentifier.ReturnItemID = nReturnItemID;
            info.ItemStatus = EItemStatus.MarkedForReturn;

            // Reserved as a ReturnItem, whereas the other single-item methods here reserve a
            // ForwardItem.
            ItemIdentifier iid = new ItemIdentifier(EItemType.ReturnItem, nReturnItemID);
            if (X9Reserve.ReserveItem(conn, iid) == false)
                throw new X9Exception(ResultCode.ItemAlreadyReserved, "Unable to reserve item");
            try
            {
                X9Update.UpdateItem(conn, info);
            }
            finally
            {
                X9Reserve.ReleaseItem(conn, iid);
            }

        }

        /// <summary>
        /// Sets whatever status is passed, with no check on the current status.
        /// </summary>
        public static void UpdateItemStatus(string strConn, long nItemID, EItemStatus e)
        {
            ConnectionInfo conn = new ConnectionInfo(strConn);

            ItemUpdateInfo info = new ItemUpdateInfo();
            info.ItemIdentifier.ForwardItemID = nItemID;
            info.ItemStatus = e;

            ItemIdentifier iid = new ItemIdentifier(EItemType.ForwardItem, nItemID);
            if (X9Reserve.ReserveItem(conn, iid) == false)
                throw new X9Exception(ResultCode.ItemAlreadyReserved, "Unable to reserve item");
            try
            {
                X9Update.UpdateItem(conn, info);
            }
            finally
            {
                X9Reserve.ReleaseItem(conn, iid);
            }
        }

        /// <summary>
        /// The reason and catalyst codes are stored exactly as given, with no lookup through
        /// X9Settings.GetReturnCode.
        /// </summary>
        public static void UpdateItemReturnReason(string strConn, long nItemID, char code, string catcode)
        {
            ConnectionInfo conn = new ConnectionInfo(strConn);

            ItemUpdateInfo info = new ItemUpdateInfo();
            info.ItemIdentifier.ForwardItemID = nItemID;
            info.MarkedForReturnReason = code;
            info.MarkedForReturnCatalystReason = catcode;

            ItemIdentifier iid = new ItemIdentifier(EItemType.ForwardItem, nItemID);
            if (X9Reserve.ReserveItem(conn, iid) == false)
                throw new X9Exception(ResultCode.ItemAlreadyReserved, "Unable to reserve item");
            try
            {
                X9Update.UpdateItem(conn, info);
            }
            finally
            {
                X9Reserve.ReleaseItem(conn, iid);
            }
        }

        public static void UpdateManualReturnRoutingNum(string strConn, long nItemID, string rt)
        {
            ConnectionInfo conn = new ConnectionInfo(strConn);

            ItemUpdateInfo info = new ItemUpdateInfo();
            info.ItemIdentifier.ForwardItemID = nItemID;
            info.ManualReturnRoutingNum = rt;

            ItemIdentifier iid = new ItemIdentifier(EItemType.ForwardItem, nItemID);
            if (X9Reserve.ReserveItem(conn, iid) == false)
                throw new X9Exception(ResultCode.ItemAlreadyReserved, "Unable to reserve item");
            try
            {
                X9Update.UpdateItem(conn, info);
            }
            finally
            {
                X9Reserve.ReleaseItem(conn, iid);
            }
        }

        /// <summary>
        /// The pair code and catcode is mapped through X9Settings.GetReturnCode, and rc.Code is
        /// stored as the reason; the catalyst reason field is not set. Returns false when the
        /// reservation fails, logged as a warning, or on any exception, logged as an error. If
        /// UpdateItem throws, the finally releases first and the outer catch then logs it.
        /// </summary>
        public static bool MarkItemForReturn(string strConn, long nItemID, char code, string catcode, string rt)
        {
            bool bRetVal = true;
            DBLogger l = new DBLogger();
            try
            {
                l.Item = new ItemIdentifier(EItemType.ForwardItem, nItemID);
                ConnectionInfo conn = new ConnectionInfo(strConn);

                ReturnCode rc = X9Settings.GetReturnCode(code, catcode);
                ItemUpdateInfo info = new ItemUpdateInfo();
                info.ItemIdentifier.ForwardItemID = nItemID;
                info.ItemStatus = EItemStatus.MarkedForReturn;
                info.MarkedForReturnReason = rc.Code;
                info.ManualReturnRoutingNum = rt;

                ItemIdentifier iid = new ItemIdentifier(EItemType.ForwardItem, nItemID);


                if (X9Reserve.ReserveItem(conn, iid) == true)
                {
                    try
                    {
                        X9Update.UpdateItem(conn, info);
                        l.LogItemInformationMessage(l.Item, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Successfully marked item for return");
                    }
                    finally
                    {
                        X9Reserve.ReleaseItem(conn, iid);
                    }
                }
                else
                {
                    bRetVal = false;
                    l.LogWarningMessage(l.Item, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Unable to reserve item and cannot mark item for return");
                }
            }
            catch (Exception ex)
            {
                bRetVal = false;
                l.LogErrorMessage(ex, "Error marking item for return");
            }
            return bRetVal;
        }

        /// <summary>
        /// A space means no reason was chosen and throws a plain Exception. Otherwise the code is
        /// mapped with a null category, and true is passed as the last argument.
        /// </summary>
        public static void MarkAllItemsForReturn(string strConn, long nFileID, char eReturnReason)
        {
            if (eReturnReason == ' ')
                throw new Exception("Return reason is not set");


            ReturnCode rc = X9Settings.GetReturnCode(eReturnReason, null);

            X9Update.UpdateItemsInFile(strConn, nFileID, EItemStatus.MarkedForReturn, rc.Code, null, true);
        }

        /// <summary>
        /// Sets every item in the file back to Presented, with a space as the reason, "" as the
        /// routing number, and false as the last argument.
        /// </summary>
        public static void UnmarkAllItemsForReturn(string strConn, long nFileID)
        {
            X9Update.UpdateItemsInFile(strConn, nFileID, EItemStatus.Presented, ' ', "", false);
        }

        /// <summary>
        /// When bClearManualRoutingNum is true, the payload's routing number is "". When it is
        /// false, the routing number is null. Failures are handled as in MarkItemForReturn.
        /// </summary>
        public static bool UnmarkItemForReturn(string strConn, long nItemID, bool bClearManualRoutingNum)
        {
            DBLogger l = new DBLogger();
            bool bRetVal = true;
            try
            {
                l.Item = new ItemIdentifier(EItemType.ForwardItem, nItemID);


                string strMRRT = null;
                if (bClearManualRoutingNum == true)
                    strMRRT = "";

                ConnectionInfo conn = new ConnectionInfo(strConn);
                ItemUpdateInfo info = new ItemUpdateInfo();
                info.ItemIdentifier.ForwardItemID = nItemID;
                info.ItemStatus = EItemStatus.Presented;
                info.ManualReturnRoutingNum = strMRRT;

                ItemIdentifier iid = new ItemIdentifier(EItemType.ForwardItem, nItemID);

                if (X9Reserve.ReserveItem(conn, iid) == true)
                {
                    try
                    {
                        X9Update.UpdateItem(conn, info);
                        l.LogItemInformationMessage(l.Item, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Successfully unmarked item for return");
                    }
                    finally
                    {
                        X9Reserve.ReleaseItem(conn, iid);
                    }
                }
                else
                {
                    bRetVal = false;
                    l.LogWarningMessage(l.Item, MelsaRia.X9SQL.EAuditType.GeneralItem, null, "Unable to reserve item and cannot unmark item for return");
                }
            }
            catch (Exception ex)
            {
                bRetVal = false;
                l.LogErrorMessage(ex, "Error unmarking item for return");
            }
            return bRetVal;
        }
    }
}
