/*
 * Lists the bundles of one cash letter in a repeater, showing each count as a clickable link when
 * nonzero or as a plain label when zero, and passes clicks to the parent as browse actions.
 * DisplayBundles stores the cash letter ID and binds the repeater; the object data source's
 * Selecting handler then passes that ID and an all-rows query option to the select method, and its
 * Selected handler switches between the repeater and the none-found label. On the first load, item
 * summaries grouped by bundle are recalculated first. Counts sent to the parent are read back from
 * the rendered link or label text.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Maintain;

using Globals = GaltaVia.Globals;
using BrowseEventArgs = GaltaVia.BrowseEventArgs;

public partial class ucBrowseBundles : BrowseBaseControl
{
    /// <summary>
    /// A plain field, not kept in ViewState, so it stays 0 in any request that has not called
    /// DisplayBundles before binding.
    /// </summary>
    private int _CLID;

    #region Properties

    /// <summary>
    /// Reports the bundle level to BrowseBaseControl.
    /// </summary>
    protected override GaltaVia.BrowseEventArgs.BrowseLevel BrowseLevel
    {
        get { return GaltaVia.BrowseEventArgs.BrowseLevel.Bundle; }
    }

    #endregion

    protected void Page_Load(object sender, EventArgs e)
    {
        if (!Page.IsPostBack)
        {
            // Runs only on the first request, not on postbacks, so summaries are not recalculated
            // on every click.
            X9Calc.RecalcItemSummary(X9Settings.ConnectionString, EGroupBy.BundleID, false, false);
        }
    }

    protected void rptBundles_ItemDataBound(object sender, RepeaterItemEventArgs e)
    {
        // Header, footer and separator rows of a repeater carry no data item, so only data rows
        // are processed.
        if (e.Item.DataItem == null) return;

        ItemSummary iis = (ItemSummary)e.Item.DataItem;
        {
            LinkButton hylDuplicates = (LinkButton)e.Item.FindControl("hylDuplicates");
            // Link and label are exact opposites for each count: 5 shows the link, 0 shows the
            // label. A negative count would hide both.
            hylDuplicates.Visible = (iis.NumDuplicateItemsDetected > 0);
            Label lblDuplicates = (Label)e.Item.FindControl("lblDuplicates");
            lblDuplicates.Visible = (iis.NumDuplicateItemsDetected == 0);

            LinkButton hylDupsReturned = (LinkButton)e.Item.FindControl("hylDupsReturned");
            hylDupsReturned.Visible = (iis.NumDuplicateItemsReturned > 0);
            Label lblDupsReturned = (Label)e.Item.FindControl("lblDupsReturned");
            lblDupsReturned.Visible = (iis.NumDuplicateItemsReturned == 0);

            LinkButton hylWaitingReview = (LinkButton)e.Item.FindControl("hylWaitingReview");
            hylWaitingReview.Visible = (iis.NumItemsWaitingReview > 0);
            Label lblWaitingReview = (Label)e.Item.FindControl("lblWaitingReview");
            lblWaitingReview.Visible = (iis.NumItemsWaitingReview == 0);

            LinkButton hylMarkedReturn = (LinkButton)e.Item.FindControl("hylMarkedReturn");
            hylMarkedReturn.Visible = (iis.NumItemsMarkedForReturn > 0);
            Label lblMarkedReturn = (Label)e.Item.FindControl("lblMarkedReturn");
            lblMarkedReturn.Visible = (iis.NumItemsMarkedForReturn == 0);

            LinkButton hylReturned = (LinkButton)e.Item.FindControl("hylReturned");
            hylReturned.Visible = (iis.NumItemsReturned > 0);
            Label lblReturned = (Label)e.Item.FindControl("lblReturned");
            lblReturned.Visible = (iis.NumItemsReturned == 0);
        }

    }

    protected void rptBundles_ItemCommand(object source, RepeaterCommandEventArgs e)
    {
        int iCount = 0;

        switch (e.CommandName)
        {
            case "Select":
                // The item count comes from the label text, so int.Parse throws if that text is
                // empty or not a number.
                Label lblNumItems = (Label)e.Item.FindControl("lblNumItems");
                iCount = int.Parse(lblNumItems.Text);
                // CommandArgument holds the bundle ID and the hylBundle link text supplies the
                // bundle name for the parent.
                NotifyParent(BrowseEventArgs.BrowseAction.ShowItems, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, iCount);
                break;
            case "ShowDuplicates":
                iCount = int.Parse(((LinkButton)e.Item.FindControl("hylDuplicates")).Text);
                // Example: a link showing 3 passes 6 to the parent.
                iCount = iCount * 2;    // Double counts are double counted since we don't know which is a duplicate until we find a match.
                NotifyParent(BrowseEventArgs.BrowseAction.ShowDuplicates, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, iCount);
                break;
            case "ShowDupsReturned":
                iCount = int.Parse(((LinkButton)e.Item.FindControl("hylDupsReturned")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowDupsReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, iCount);
                break;
            case "ShowWaitingReview":
                iCount = int.Parse(((LinkButton)e.Item.FindControl("hylWaitingReview")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowWaitingReview, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, iCount);
                break;
            case "ShowMarkedReturn":
                iCount = int.Parse(((LinkButton)e.Item.FindControl("hylMarkedReturn")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowMarkedReturn, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, iCount);
                break;
            case "ShowReturned":
                iCount = int.Parse(((LinkButton)e.Item.FindControl("hylReturned")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, iCount);
                break;
            default:
                break;
        }
    }

    public void DisplayBundles(long iCLID)
    {
        // Must be set before DataBind, because binding raises odsBundles_Selecting, which reads
        // this field.
        _CLID = (int)iCLID;
        rptBundles.DataBind();
    }

    protected void odsBundles_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        QueryOptions o = new QueryOptions();
        // AllRows requests every bundle of the cash letter, without paging.
        o.QueryRows = EQueryRows.AllRows;
        e.InputParameters["o"] = o;
        e.InputParameters["CLID"] = _CLID;
    }

    protected void odsBundles_Selected(object sender, ObjectDataSourceStatusEventArgs e)
    {
        // The select method's return value is treated as a list of ItemSummary; an empty list
        // hides the repeater and shows the none-found label.
        List<ItemSummary> Collection = (List<ItemSummary>)e.ReturnValue;
        rptBundles.Visible = (Collection.Count > 0);
        lblNoneFound.Visible = (Collection.Count == 0);
    }
}
