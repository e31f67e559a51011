/*
 * Tracks, per user session, the items reserved while the user works, and releases them when the
 * user moves to another page so that reservations are not left behind. Callers report reservations
 * and releases through OnItemReserved and OnItemReleased. The page base calls OnPagePreLoad on
 * each first (non-postback) load. That method asks the database who holds each tracked item,
 * releases those still held by the current user, and then empties the list. Every method that
 * touches the list takes the same lock and logs failures instead of throwing.
 */
using System.Collections.Generic;
using System.Linq;
using System.Web;
using MelsaRia.X9SQL;
using GaltaVia;

public class AbandonedItemsTracker
{
    readonly IList<MelsaRia.X9SQL.Query.ItemDetail> _reservedItems;
    /// <summary>
    /// Guards _reservedItems, because every request in the session shares this one instance.
    /// </summary>
    readonly object _syncRoot;

    public static AbandonedItemsTracker Current
    {
        // The tracker is created on first access and stored in session state under
        // "AbandonedItemsTracker", so each session gets one. This needs a current HTTP context
        // with session enabled.
        get
        {
            var session = HttpContext.Current.Session["AbandonedItemsTracker"] as AbandonedItemsTracker;

            if (session == null)
            {
                HttpContext.Current.Session["AbandonedItemsTracker"] = session = new AbandonedItemsTracker();
            }

            return session;
        }
    }

    protected AbandonedItemsTracker()
    {
        _syncRoot = new object();
        _reservedItems = new List<MelsaRia.X9SQL.Query.ItemDetail>();
    }

    public void OnItemReserved(MelsaRia.X9SQL.Query.ItemDetail item)
    {
        lock (_syncRoot)
        {
            try
            {
                // A reservation that is already tracked with the same three IDs is ignored, so
                // each item has one entry.
                var existing = FindReservedItems(item.ItemIdentifier);

                if (!existing.Any())
                {
                    _reservedItems.Add(item);
                }
            }
            catch (System.Exception ex)
            {
                DBLogger lg = new DBLogger("Abandoned Items Tracker", Globals.CurrentUser.UserID);
                lg.LogErrorMessage(ex, "Error adding reserved item to tracker.");
            }
        }
    }

    public void OnItemReleased(ItemIdentifier itemIdentifier)
    {
        lock (_syncRoot)
        {
            try
            {
                // FindReservedItems returns a separate list, so removing from _reservedItems
                // inside this loop does not change the sequence being enumerated.
                var lookup = FindReservedItems(itemIdentifier);

                foreach (var item in lookup)
                {
                    _reservedItems.Remove(item);
                }
            }
            catch (System.Exception ex)
            {
                DBLogger lg = new DBLogger("Abandoned Items Tracker", Globals.CurrentUser.UserID);
                lg.LogErrorMessage(ex, "Error removing reserved item from tracker.");
            }
        }
    }

    public void OnPagePreLoad()
    {
        DBLogger lg = new DBLogger("Abandoned Items Tracker", Globals.CurrentUser.UserID);
        lock (_syncRoot)
        {
            try
            {
                // if the current page is the item details page, don't auto release.
                if (HttpContext.Current.Request.RawUrl.ToLower().Contains("x9businessqueueitem.aspx"))
                {
                    return;
                }

                var connectionInfo = new ConnectionInfo(Globals.ConnectionString);

                foreach (var item in _reservedItems)
                {
                    try
                    {
                        // Only items still reserved by the current user are released. Items held
                        // by someone else are simply dropped when the list is cleared.
                        if (Globals.CurrentUser.UserID == GetReservedUserId(item.ItemIdentifier))
                        {
                            X9Reserve.ReleaseItem(connectionInfo, item.ItemIdentifier);
                            lg.LogItemInformationMessage(item.ItemIdentifier, EAuditType.ItemAbandoned, item.ItemCategoryID, "Abandoned item released.");
                        }
                    }
                    catch (System.Exception ex)
                    {
                        lg.LogErrorMessage(ex, "Error releasing abandoned item.");
                    }
                }

                // The list is cleared whether or not each release succeeded, so a failed release
                // is not retried on the next page load.
                _reservedItems.Clear();
            }
            catch (System.Exception ex)
            {
                lg.LogErrorMessage(ex, "Error checking for abandoned items.");
            }
        }
    }

    IList<MelsaRia.X9SQL.Query.ItemDetail> FindReservedItems(ItemIdentifier itemIdentifier)
    {
        // Two entries match only when ForwardItemID, CreditItemID and ReturnItemID are all equal.
        return _reservedItems.Where(i => i.ItemIdentifier.ForwardItemID == itemIdentifier.ForwardItemID && i.ItemIdentifier.CreditItemID == itemIdentifier.CreditItemID && i.ItemIdentifier.ReturnItemID == itemIdentifier.ReturnItemID).ToList();
    }

    /// <summary>
    /// Filters on the first positive ID, checked in the order Forward, Return, Credit, and returns
    /// the ReservedUserID; no row or a null value gives 0. Example: Forward 0, Return 57, Credit 12
    /// gives the single criterion ReturnItemID = "57" with item type Return.
    /// </summary>
    private int GetReservedUserId(ItemIdentifier itemIdentifier)
    {
        var X9 = Globals.NewX9Query();

        var options = new MelsaRia.X9SQL.Query.QueryOptions
        {
            Top = 1,
            QueryRows = MelsaRia.X9SQL.Query.EQueryRows.Detail
        };

        var params_ = new List<MelsaRia.X9SQL.Query.ItemDetailCriteriaP>();

        if (itemIdentifier.ForwardItemID > 0)
        {
            params_.Add(new MelsaRia.X9SQL.Query.ItemDetailCriteriaP(MelsaRia.X9SQL.Query.EItemDetailField.ForwardItemID, itemIdentifier.ForwardItemID.ToString(), MelsaRia.X9SQL.Query.EFieldOrder.None));
        }
        else if (itemIdentifier.ReturnItemID > 0)
        {
            params_.Add(new MelsaRia.X9SQL.Query.ItemDetailCriteriaP(MelsaRia.X9SQL.Query.EItemDetailField.ReturnItemID, itemIdentifier.ReturnItemID.ToString(), MelsaRia.X9SQL.Query.EFieldOrder.None));
        }
        else if (itemIdentifier.CreditItemID > 0)
        {
            params_.Add(new MelsaRia.X9SQL.Query.ItemDetailCriteriaP(MelsaRia.X9SQL.Query.EItemDetailField.CreditItemID, itemIdentifier.CreditItemID.ToString(), MelsaRia.X9SQL.Query.EFieldOrder.None));
        }

        // An identifier without a positive ForwardItemID is queried as a Return item, even when it
        // has only a CreditItemID.
        var itemType = itemIdentifier.ForwardItemID > 0
            ? EItemType.Forward
            : EItemType.Return;
        var fields = new List<MelsaRia.X9SQL.Query.EItemDetailField>
                     {
                         MelsaRia.X9SQL.Query.EItemDetailField.ReservedUserID
                     };
        options.AuditType = EAuditType.None;
        var items = X9.GetItemDetailP(options, params_, fields, itemType, false);

        return items.Select(i => i.ReservedUserID.GetValueOrDefault()).FirstOrDefault();
    }
}
