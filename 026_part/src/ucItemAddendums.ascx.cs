/*
 * Shows the addendum records of either a forward item or a return item in a grid inside a
 * collapsible panel that loads its content on demand. DisplayAddendums stores both IDs in
 * ViewState and resets the panel, and the panel's load-content event then calls ReloadAddendums.
 * That method queries forward A and C addendums when ItemID is positive, or return A and D
 * addendums by ReturnItemID otherwise. It appends a biller trace row when one exists, binds the
 * rows to the grid, relabels the reason column and logs any failure to the panel.
 */
using System;
using System.Linq;
using System.Web.UI;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class ucItemAddendums : System.Web.UI.UserControl
{
    protected X9Web.global_asax ApplicationInstance
    {
        get { return (X9Web.global_asax)this.Context.ApplicationInstance; }
    }

    /// <summary>
    /// Kept in ViewState so the IDs survive the postback between DisplayAddendums and the later
    /// panel load.
    /// </summary>
    protected long? ItemID
    {
        get { return (long?)ViewState["ItemID"]; }
        set { ViewState["ItemID"] = value; }
    }

    protected long? ReturnItemID
    {
        get { return (long?)ViewState["ReturnItemID"]; }
        set { ViewState["ReturnItemID"] = value; }
    }

    /// <summary>
    /// Only records the IDs; no query runs until the panel raises its load-content event.
    /// </summary>
    public void DisplayAddendums(long? itemID, long? returnItemID)
    {
        ItemID = itemID;
        ReturnItemID = returnItemID;

        // Force the control to reload the addendums.
        ucAjaxCollapsiblePanel.ResetContent();
    }

    protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
    {
        ReloadAddendums();
    }

    private void ReloadAddendums()
    {
        try
        {
            var billerTraceAdded = false;

            var query = Globals.NewX9Query();

            // A null or non-positive ItemID selects the return path, e.g. ItemID 0 with
            // ReturnItemID 42 queries return addendums for 42; the same test picks the second list
            // below.
            var addendumAs = ItemID.HasValue && (ItemID.Value > 0) ? query.GetAddendumADetail(ItemID).ToList<BaseAddendumDetail>() : query.GetReturnAddendumADetail(ReturnItemID).ToList<BaseAddendumDetail>();
            var addendumCs = ItemID.HasValue && (ItemID.Value > 0) ? query.GetAddendumCDetail(ItemID).ToList<BaseAddendumDetail>() : query.GetReturnAddendumDDetail(ReturnItemID).ToList<BaseAddendumDetail>();

            // The biller trace lookup receives both IDs whichever addendum path was chosen above.
            var itemIdentifier = new ItemIdentifier { ForwardItemID = ItemID, ReturnItemID = ReturnItemID };
            var billerTrace = query.GetBillerTrace(itemIdentifier);
            if (billerTrace != null)
            {
                billerTraceAdded = true;
                var addendum = new BillerTraceAsAddendumDetail
                                   {
                                       RoutingNum = billerTrace.OwnerIdentifier, // NOTE: This is the raw value, _not_ formatted.
                                       UserData = billerTrace.UserDataFormatted
                                   };

                // Added to the second list, so the trace row is shown after every A record.
                addendumCs.Add(addendum);
            }

            // When ReturnReason has text only its first character is passed to GetReason, e.g.
            // "R1" becomes GetReason('R', null); otherwise UserData fills the same column.
            var items = addendumAs.Concat(addendumCs).Select(r => new
            {
                r.X9RecordType,
                r.RoutingNum,
                r.BusinessDate,
                r.SequenceNum,
                r.TruncatorIndicator,
                ReturnReasonOrUserData = string.IsNullOrEmpty(r.ReturnReason) ? r.UserData : X9Settings.GetReason(r.ReturnReason[0], null)
            });

            grdAddendumRecords.DataSource = items;
            grdAddendumRecords.DataBind();
            // The column header changes only when a trace row was added, and the setting decides
            // which label it gets.
            if (billerTraceAdded)
            {
                if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                    Globals.ReLabelColumn(this.grdAddendumRecords, "Return Reason", "Return Reason / Early Warning");
                else
                    Globals.ReLabelColumn(this.grdAddendumRecords, "Return Reason", "Return Reason / User Data");
            }
        }
        catch (Exception ex)
        {
            // Failures are logged and shown inside the panel instead of propagating to the page.
            const string message = "Error loading item addendums.";
            var logger = new DBLogger("Item Detail");
            logger.LogErrorMessage(ex, message);
            ucAjaxCollapsiblePanel.ShowError(message);
        }
    }
}
