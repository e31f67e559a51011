/*
 * Web service, callable from script, whose methods change an item's status, return reason, return
 * routing number or vendor. Each method reports success as a bool and turns any exception into
 * false, so callers get no error detail. UpdateItemAll and UpdateItemAll2 reserve the item around
 * one combined update, while the other methods write directly. UpdateVendorAsync queues
 * UpdateVendor on the thread pool through ProcessVendorUpdate, which logs failures because no
 * caller waits for the result.
 */
using System;
using System.Threading;
using System.Web;
using System.Web.Services;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

[WebService(Namespace = "http://x9service.example/")]
[WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
[System.Web.Script.Services.ScriptService]
public class ItemUpdate : System.Web.Services.WebService
{
    /// <summary>
    /// Carries both arguments through the single object parameter of the thread-pool callback.
    /// </summary>
    private class VendorToUpdate
    {
        public int returnItemID;

        public string vendor;
    }

    public void ProcessVendorUpdate(object o)
    {
        DBLogger log = null;
        string errorMessage = null;
        try
        {
            log = new DBLogger();
            log.Subject = "Update Vendor";

            // The message is built before the update so that the catch can log which item and
            // vendor failed.
            var toUpdate = (VendorToUpdate)o;
            errorMessage = string.Format("Updating return item (n={0}) with vendor {1}", toUpdate.returnItemID, toUpdate.vendor);
            // A false result is turned into an exception so it is logged the same way as a thrown
            // error.
            if(!UpdateVendor(toUpdate.returnItemID, toUpdate.vendor))
            {
                throw new Exception("Unable to update vendor.");
            }
            
        }
        catch(Exception ex)
        {
            log.LogErrorMessage(ex, errorMessage);
        }
    }

    [WebMethod]
    public bool UpdateItemAll(int itemID, string status, string sReason, string routingNum) {
        // An integer ID is always treated as a forward item here.
        ItemIdentifier iid = new ItemIdentifier(EItemType.ForwardItem, itemID);

        return UpdateItemAll2(iid, status, sReason, routingNum);
    }

    [WebMethod]
    public bool UpdateItemAll2(ItemIdentifier iid, string status, string sReason, string routingNum)
    {
        string connString = Globals.ConnectionString;
        var x9item = new X9Item(connString, iid);
        try
        {
            // If the reservation fails, nothing is changed and false is returned; the finally
            // block still calls Release on this path too.
            if (!x9item.Reserve())
                return false;
            var dynStatus = new DynItemStatus();
            dynStatus.name = status.Replace(" ", ""); // Convert Marked for Return to MarkedForReturn;
            // The null-conditional access leaves the reason null, instead of throwing, when no
            // return code is found.
            var dynReturnCode = X9Settings.GetReturnCode(sReason, null)?.Code;

            var connectionInfo = new ConnectionInfo(connString);
            var updateInfo = new ItemUpdateInfo()
            {
                ItemIdentifier = iid,
                ItemStatus = dynStatus.EItemStatus,
                MarkedForReturnReason = dynReturnCode,
                ManualReturnRoutingNum = routingNum,
                Reservation = MelsaRia.X9SQL.EReservation.NoRequirement
            };

            x9item.Update(updateInfo);
            
            return true;
        }
        catch
        {
            return false;
        }
        finally
        {
            x9item.Release();
        }
    }

    [WebMethod]
    public bool UpdateVendorAsync(int returnItemID, string vendor)
    {
        var submitted = false;
        try
        {           
            var toUpdate = new VendorToUpdate();
            toUpdate.returnItemID = returnItemID;
            toUpdate.vendor = vendor;

            WaitCallback callback = new WaitCallback(ProcessVendorUpdate);
            // The result only says whether the work was queued; the outcome of the update shows up
            // only in the log.
            submitted = ThreadPool.QueueUserWorkItem(callback, toUpdate);
        }
        catch
        {
            submitted = false;
        }

        return submitted;
    }

    [WebMethod]
    public bool UpdateVendor(int returnItemID, string vendor)
    {
        string connString = Globals.ConnectionString;
        try
        { 
            var connectionInfo = new ConnectionInfo(connString);
            var updateInfo = new ItemUpdateInfo();                
            updateInfo.ItemIdentifier.ReturnItemID = returnItemID;
            // Every vendor update also moves the item to WaitingReview.
            updateInfo.ItemStatus = MelsaRia.X9SQL.EItemStatus.WaitingReview;
            updateInfo.VendorIdentifier = vendor;
            updateInfo.Reservation = MelsaRia.X9SQL.EReservation.NoRequirement; // nothing here reserves the item (the default requires it: ItemNotReserved)
            X9Update.UpdateItem(connectionInfo, updateInfo);
            return true;
        }
        catch
        {
            return false;
        }
    }

    [WebMethod]
    public bool UpdateItemStatus(int itemID, string status)
    {
        string connString = Globals.ConnectionString;
        try
        {
            var dynStatus = new DynItemStatus();
            // This one display name is mapped directly; any other name goes to the name property
            // unchanged.
            if(status == "Marked For Return")
            {
                dynStatus.EItemStatus = EItemStatus.MarkedForReturn;
            }
            else
            {
                dynStatus.name = status;
            }

            // Choosing Presented removes the return mark instead of writing a status.
            if(dynStatus.EItemStatus == EItemStatus.Presented)
            {
                MelsaRia.X9SQL.X9ReturnClient.UnmarkItemForReturn(connString, itemID, false);
            }
            else
            {
                // If no status could be resolved, Value throws and the method returns false.
                MelsaRia.X9SQL.X9ReturnClient.UpdateItemStatus(connString, itemID, dynStatus.EItemStatus.Value);
            }

            return true;

        }
        catch
        {
            return false;
        }
    }

    [WebMethod]
    public bool ItemUpdateReturnReason(int itemID, string sReason)
    {
        string connString = Globals.ConnectionString;
        try
        {
            // There is no null check here: if GetReturnCode returns null, reading Code throws and
            // the method returns false.
            char reason = X9Settings.GetReturnCode(sReason, null).Code;
            MelsaRia.X9SQL.X9ReturnClient.UpdateItemReturnReason(connString, itemID, reason, null);
            return true;
        }
        catch
        {
            return false;
        }
    }

    [WebMethod]
    public bool UpdateItemReturnRoutingNum(int itemID, string routingNum)
    {
        string connString = Globals.ConnectionString;
        try
        {
           
            MelsaRia.X9SQL.X9ReturnClient.UpdateManualReturnRoutingNum(connString, itemID, routingNum);
            return true;
        }
        catch
        {
            return false;
        }
    }
}
