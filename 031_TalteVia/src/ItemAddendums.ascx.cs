/*
 * Shows addendum records for an item or a return item in grdAddendumRecords, inside
 * ucAjaxCollapsiblePanel. DisplayAddendums stores both IDs in ViewState and calls ResetContent;
 * when the panel raises OnLoadContent, ReloadAddendums queries by ItemID when it is positive, else
 * by ReturnItemID, and binds the combined list. Errors are logged and shown in the panel instead
 * of propagating.
 */
using System;
using System.Data;
using System.Linq;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class ucItemAddendums : UserControl
{
    /// <summary>
    /// Item ID, required if ReturnItemID is null
    /// </summary>
    protected long? ItemID
    {
        get { return (long?)ViewState["ItemID"]; }
        set { ViewState["ItemID"] = value; }
    }

    /// <summary>
    /// Item ID, required if ItemID is null
    /// </summary>
    protected long? ReturnItemID
    {
        get { return (long?)ViewState["ReturnItemID"]; }
        set { ViewState["ReturnItemID"] = value; }
    }

    /// <summary>
    /// Only stores the IDs; the query runs later from the panel's event, which is why the IDs live
    /// in ViewState across postbacks.
    /// </summary>
    public void DisplayAddendums(long? itemID, long? returnItemID)
    {
        ItemID = itemID;
        ReturnItemID = returnItemID;
        this.ucAjaxCollapsiblePanel.ResetContent();
    }

    protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
    {
        ReloadAddendums();
    }

    /// <summary>
    /// Redraw the addendum list
    /// </summary>
    private void ReloadAddendums()
    {
        try
        {
            X9Query query = Globals.NewX9Query();
            System.Collections.Generic.List<BaseAddendumDetail> AdendumsA = null;
            System.Collections.Generic.List<BaseAddendumDetail> AdendumsC = null;
            // A null, zero or negative ItemID falls through to the return-item queries, which use
            // the A and D addendum methods.
            if (ItemID!=null && ItemID.Value > 0)
            {
               AdendumsA = query.GetAddendumADetail(ItemID).ToList();
               AdendumsC = query.GetAddendumCDetail(ItemID).ToList();
            }
            else
            {
                AdendumsA = query.GetReturnAddendumADetail(ReturnItemID).ToList();
                AdendumsC = query.GetReturnAddendumDDetail(ReturnItemID).ToList();
            }

            // Parse the ReturnReason
            var ds = AdendumsA.Concat(AdendumsC)
                .Select(r=>new {r.X9RecordType,r.RoutingNum,r.BusinessDate,r.SequenceNum,r.TruncatorIndicator,ReturnReasonDescription = string.IsNullOrEmpty(r.ReturnReason)?null:X9Settings.GetReason(r.ReturnReason[0])});
           
            // Rows are A records first, then the C or D ones; each is projected to an anonymous
            // object whose ReturnReasonDescription comes from X9Settings.GetReason on the first
            // character of ReturnReason, or is null when ReturnReason is empty.
            grdAddendumRecords.DataSource = ds;
            grdAddendumRecords.DataBind();
        }
        catch (Exception ex)
        {
            string error = "Error loading item addendums.";
            new DBLogger("Item Detail").LogErrorMessage(ex, error);
            this.ucAjaxCollapsiblePanel.ShowError(error);
        }
     
    }


}
