/*
 * Lists bundle summaries for a selected identifier in a repeater and turns clicks on a row's
 * counts into navigation requests passed up through NotifyParent. DisplayBundles stores the
 * identifier and binds. odsBundles_Selecting hands that identifier to the data source, and
 * odsBundles_Selected swaps in a none-found label for an empty result. Each bound row gets its
 * count links and zero labels toggled, and row commands later read those counts back from the
 * rendered text. Item summaries are recalculated by file on the first request only.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class ucBrowseBundles : BrowseBaseControl
{
    /// <summary>
    /// Set only by DisplayBundles and kept in a plain field, so it is 0 on any request where
    /// binding happens before DisplayBundles runs.
    /// </summary>
    private int _CLID;

    protected override BrowseEventArgs.BrowseLevel BrowseLevel
    {
        get { return BrowseEventArgs.BrowseLevel.BundleList; }
    }
    /// <summary>
    /// True only for an exact, case-sensitive M=InReturns in the query string; a missing key yields
    /// null and so false.
    /// </summary>
    public bool IsInclearingReturnFileMode {
        get  {
           return (Request.QueryString["M"] == "InReturns");
        }
    }
    protected void Page_Load(object sender, EventArgs e)
    {
        // Postbacks such as row commands skip this recalculation.
        if (!Page.IsPostBack)
        {
            MelsaRia.X9SQL.Maintain.X9Calc.RecalcItemSummary(X9Settings.ConnectionString, EGroupBy.ByFile, false, false);
        }
    }

    protected void rptBundles_ItemDataBound(object sender, RepeaterItemEventArgs e)
    {
        // Header, footer and separator rows have no data item.
        if (e.Item.DataItem == null)
            return;
        // A failure such as a missing control or a data item of another type is logged, not
        // rethrown; the rest of this row's toggles are skipped and the repeater goes on binding.
        try
        {
            ItemSummary itemSum = (ItemSummary)e.Item.DataItem;

            LinkButton hylDuplicates = ((LinkButton)e.Item.FindControl("hylDuplicates"));
            int? dups = itemSum.NumDuplicateItemsDetected;
            // A link shows only for a count above zero; a lifted comparison with null is false, so
            // a null count never shows it.
            hylDuplicates.Visible = (dups > 0 && dups.HasValue);
            Label lblDuplicates = ((Label)e.Item.FindControl("lblDuplicates"));
            int? dups2 = itemSum.NumDuplicateItemsDetected;
            // This label needs an exact 0, so a null duplicate count hides both link and label;
            // the returned and marked-for-return pairs follow the same rule.
            lblDuplicates.Visible = (dups2 == 0 && dups2.HasValue);

            LinkButton hylDupsReturned= ((LinkButton)e.Item.FindControl("hylDupsReturned"));
            int? dupsReturned= itemSum.NumDuplicateItemsReturned;
            hylDupsReturned.Visible = (dupsReturned > 0 && dupsReturned.HasValue);
            Label lblDupsReturned = ((Label)e.Item.FindControl("lblDupsReturned"));
            int? dupsReturned2 = itemSum.NumDuplicateItemsReturned;
            lblDupsReturned.Visible = (dupsReturned2 == 0 && dupsReturned2.HasValue);

            LinkButton hylWaitingReview = ((LinkButton)e.Item.FindControl("hylWaitingReview"));
            int? waitRev = itemSum.NumItemsWaitingReview;
            hylWaitingReview.Visible = (waitRev > 0 && waitRev.HasValue);
            Label lblWaitingReview = ((Label)e.Item.FindControl("lblWaitingReview"));
            int? waitRev2 = itemSum.NumItemsWaitingReview;
            // GetValueOrDefault maps null to 0 instead, so a null waiting-review count shows the
            // label; the three deposit pairs below do the same.
            lblWaitingReview.Visible = (waitRev2.GetValueOrDefault(0) == 0);

            LinkButton hylMarkedReturn = ((LinkButton)e.Item.FindControl("hylMarkedReturn"));
            int? markReturn = itemSum.NumItemsMarkedForReturn;
            hylMarkedReturn.Visible = (markReturn > 0 && markReturn.HasValue);
            Label lblMarkedReturn = ((Label)e.Item.FindControl("lblMarkedReturn"));
            int? markReturn2 = itemSum.NumItemsMarkedForReturn;
            lblMarkedReturn.Visible = (markReturn2 == 0 && markReturn2.HasValue);

            LinkButton hylReturned = ((LinkButton)e.Item.FindControl("hylReturned"));
            int? ret = itemSum.NumItemsReturned;
            hylReturned.Visible = (ret > 0 && ret.HasValue);
            Label lblReturned = ((Label)e.Item.FindControl("lblReturned"));
            int? ret2 = itemSum.NumItemsReturned;
            lblReturned.Visible = (ret2 == 0 && ret2.HasValue);

            LinkButton hylDupsDeposited = ((LinkButton)e.Item.FindControl("hylDupsDeposited"));
            int? dupsDepositedOnly = itemSum.NumDuplicateItemsDeposited;
            hylDupsDeposited.Visible = (dupsDepositedOnly > 0 && dupsDepositedOnly.HasValue);
            Label lblDupsDeposited = ((Label)e.Item.FindControl("lblDupsDeposited"));
            int? dupsDepositedOnly2 = itemSum.NumDuplicateItemsDeposited;
            lblDupsDeposited.Visible = (dupsDepositedOnly2.GetValueOrDefault(0) == 0);

            LinkButton hylMarkedDeposit = ((LinkButton)e.Item.FindControl("hylMarkedDeposit"));
            int? markDepositOnly = itemSum.NumItemsMarkedForDeposit;
            hylMarkedDeposit.Visible = (markDepositOnly > 0 && markDepositOnly.HasValue);
            Label lblMarkedDeposit = ((Label)e.Item.FindControl("lblMarkedDeposit"));
            int? markDepositOnly2 = itemSum.NumItemsMarkedForDeposit;
            lblMarkedDeposit.Visible = (markDepositOnly2.GetValueOrDefault(0) == 0);

            LinkButton hylDeposited = ((LinkButton)e.Item.FindControl("hylDeposited"));
            int? depositedOnly = itemSum.NumItemsDeposited;
            hylDeposited.Visible = (depositedOnly > 0 && depositedOnly.HasValue);
            Label lblDeposited = ((Label)e.Item.FindControl("lblDeposited"));
            int? depositedOnly2 = itemSum.NumItemsDeposited;
            lblDeposited.Visible = (depositedOnly2.GetValueOrDefault(0) == 0);
        }
        catch (Exception ex)
        {
            DBLogger logger = new DBLogger();
            logger.LogErrorMessage(ex, "Error showing bundle list");
        }
    }

    protected void rptBundles_ItemCommand(object source, RepeaterCommandEventArgs e)
    {
        // Each case reads the count back from the rendered text, so int.Parse throws a
        // FormatException if that text is empty or not an integer. CommandArgument must likewise
        // parse as an int, and unlisted command names do nothing.
        int numItems = 0;

        switch (e.CommandName)
        {
            case "Select":
                numItems = int.Parse(((Label)e.Item.FindControl("lblNumItems")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowItems, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, numItems);
                break;
            case "ShowDuplicates":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylDuplicates")).Text);
                // Duplicates come in pairs, so the item total doubles: a link showing 3 requests 6
                // items.
                numItems *= 2;
                NotifyParent(BrowseEventArgs.BrowseAction.ShowDuplicateChecks, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, numItems);
                break;
            case "ShowDupsReturned":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylDupsReturned")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowDupsReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, numItems);
                break;
            case "ShowDupsDeposited":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylDupsDeposited")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowDupsDeposited, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, numItems);
                break;
            case "ShowWaitingReview":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylWaitingReview")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowWaitingReview, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, numItems);
                break;
            case "ShowMarkedReturn":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylMarkedReturn")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowMarkedReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, numItems);
                break;
            case "ShowMarkedDeposit":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylMarkedDeposit")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowMarkedForDeposit, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, numItems);
                break;
            case "ShowReturned":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylReturned")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylBundle")).Text, numItems);
                break;
            case "ShowDeposited":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylDeposited")).Text);
                // Unlike the other cases, the name comes from the row's second child control
                // rather than hylBundle, and the longer NotifyParent overload also receives the
                // row index, 0 and null.
                NotifyParent(BrowseEventArgs.BrowseAction.ShowDeposited, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.Controls[1]).Text, numItems, e.Item.ItemIndex, 0, null);
                break;
        }
    }

    public void DisplayBundles(long iCLID)
    {
        // The unchecked cast wraps identifiers above int.MaxValue; the value must be stored before
        // DataBind, because binding raises odsBundles_Selecting, which reads it.
        _CLID = (int)iCLID;
        rptBundles.DataBind();
    }

    protected void odsBundles_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        // Asks for every row rather than one page; the keys o and CLID must match the select
        // method's parameter names.
        QueryOptions qo = new QueryOptions();
        qo.QueryRows = EQueryRows.All;
        e.InputParameters["o"] = qo;
        e.InputParameters["CLID"] = _CLID;
    }

    protected void odsBundles_Selected(object sender, ObjectDataSourceStatusEventArgs e)
    {
        // The result is cast to a List of ItemSummary; an empty list hides the repeater and shows
        // lblNoneFound.
        List<ItemSummary> itemSummary = (List<ItemSummary>)e.ReturnValue;
        rptBundles.Visible = (itemSummary.Count > 0);
        lblNoneFound.Visible = (itemSummary.Count == 0);
    }

    /// <summary>
    /// Finds the category with categoryID in the summary's category list and writes SubCount at
    /// statusIndex into the link text. The link shows only when that count is positive, and the
    /// label shows otherwise. For example, SubCount {4, 0, 2} with statusIndex 1 gives text 0, with
    /// the link hidden and the label shown.
    /// </summary>
    private void UpdateCount(RepeaterItemEventArgs e, ItemSummary itemSum, int categoryID, int statusIndex, string hyl, string lbl)
    {
        // Stays false when the category is missing or an error is caught, so the two visibility
        // lines after the try then hide the link and show the label.
        bool visible = false;
        try
        {
            List<ItemCategorySummary> itemCatSummary = itemSum.TotalItemCategories;

            ItemCategorySummary categorySummary = itemCatSummary.Find(delegate (ItemCategorySummary cat) { return (cat.ItemCategoryID == categoryID); });
            if (categorySummary != null)
            {
                int count = categorySummary.SubCount[statusIndex];
                visible = (count > 0);
                ((LinkButton)e.Item.FindControl(hyl)).Text = count.ToString();
            }
        }
        catch (Exception ex)
        {
            DBLogger logger = new DBLogger();
            logger.LogErrorMessage(ex, "Error showing count for " + hyl);
        }
        ((LinkButton)e.Item.FindControl(hyl)).Visible = visible;
        ((Label)e.Item.FindControl(lbl)).Visible = !visible;
    }
}
