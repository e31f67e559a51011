/*
 * Lists cash letter summaries for a selected file in a repeater and turns clicks on a row's counts
 * into navigation requests through NotifyParent. DisplayCashLetters stores the file identifier and
 * binds. odsCashLetters_Selecting passes that identifier with options for all rows and activeOnly
 * false, and odsCashLetters_Selected swaps in a none-found label for an empty result. Rows get
 * their count links and zero labels toggled as they bind, and each row command first sets a
 * Drilling session flag. Summaries are recalculated by cash letter on the first request only.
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

public partial class ucBrowseCashLetters : BrowseBaseControl
{
    /// <summary>
    /// Read by odsCashLetters_Selecting; being a plain field it lasts one request, so
    /// DisplayCashLetters must run before each bind.
    /// </summary>
    private int FileID;

    protected override BrowseEventArgs.BrowseLevel BrowseLevel
    {
        get { return BrowseEventArgs.BrowseLevel.FileCashLetter; }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        if (!Page.IsPostBack)
        {
            // Grouped by cash letter, where the bundle list groups by file; postbacks skip it.
            MelsaRia.X9SQL.Maintain.X9Calc.RecalcItemSummary(X9Settings.ConnectionString, EGroupBy.ByCashLetter, false, false);
        }
    }

    protected void rptCashLetters_ItemDataBound(object sender, RepeaterItemEventArgs e)
    {
        // Rows without a data item, such as header or footer, are skipped.
        if (e.Item.DataItem == null)
            return;
        try
        {
            ItemSummary itemSum = (ItemSummary)e.Item.DataItem;

            LinkButton hylDuplicates = ((LinkButton)e.Item.FindControl("hylDuplicates"));
            int? dups = itemSum.NumDuplicateItemsDetected;
            // A link shows only for a count above zero; comparing a null count gives false.
            hylDuplicates.Visible = (dups > 0 && dups.HasValue);
            Label lblDuplicates = ((Label)e.Item.FindControl("lblDuplicates"));
            int? dups2 = itemSum.NumDuplicateItemsDetected;
            // The duplicate, returned and marked-for-return labels need an exact 0, so a null
            // count hides both controls, while waiting review and the deposit pairs map null to 0
            // and show the label.
            lblDuplicates.Visible = (dups2 == 0 && dups2.HasValue);

            LinkButton hylDupsReturned = ((LinkButton)e.Item.FindControl("hylDupsReturned"));
            int? dupsReturned = itemSum.NumDuplicateItemsReturned;
            hylDupsReturned.Visible = (dupsReturned > 0 && dupsReturned.HasValue);
            Label lblDupsReturned = ((Label)e.Item.FindControl("lblDupsReturned"));
            int? dupsReturned2 = itemSum.NumDuplicateItemsReturned;
            lblDupsReturned.Visible = (dupsReturned2 == 0 && dupsReturned2.HasValue);

            LinkButton hylMarkedReturn = ((LinkButton)e.Item.FindControl("hylMarkedReturn"));
            int? markReturn = itemSum.NumItemsMarkedForReturn;
            hylMarkedReturn.Visible = (markReturn > 0 && markReturn.HasValue);
            Label lblMarkedReturn = ((Label)e.Item.FindControl("lblMarkedReturn"));
            int? markReturn2 = itemSum.NumItemsMarkedForReturn;
            lblMarkedReturn.Visible = (markReturn2 == 0 && markReturn2.HasValue);

            LinkButton hylWaitingReview = ((LinkButton)e.Item.FindControl("hylWaitingReview"));
            int? waitRev = itemSum.NumItemsWaitingReview;
            hylWaitingReview.Visible = (waitRev > 0 && waitRev.HasValue);
            Label lblWaitingReview = ((Label)e.Item.FindControl("lblWaitingReview"));
            int? waitRev2 = itemSum.NumItemsWaitingReview;
            lblWaitingReview.Visible = (waitRev2.GetValueOrDefault(0) == 0);

            LinkButton hylReturned = ((LinkButton)e.Item.FindControl("hylReturned"));
            int? ret = itemSum.NumItemsReturned;
            hylReturned.Visible = (ret > 0 && ret.HasValue);
            Label lblReturned = ((Label)e.Item.FindControl("lblReturned"));
            int? ret2 = itemSum.NumItemsReturned;
            lblReturned.Visible = (ret2 == 0 && ret2.HasValue);

            // Deposit controls are toggled here, yet the command handler below has no deposit
            // cases, so such command names would only set the session flag.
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
            // The failure is logged, the rest of this row's toggles are skipped and binding
            // continues with the next row.
            DBLogger logger = new DBLogger();
            logger.LogErrorMessage(ex, "Error showing cash letters");
        }
    }

    protected void rptCashLetters_ItemCommand(object source, RepeaterCommandEventArgs e)
    {
        int numItems = 0;

        // Set for every command, including names the switch ignores, and before any parsing that
        // could throw.
        Session["Drilling"] = "true";

        switch (e.CommandName)
        {
            case "Select":
                // Selecting a cash letter asks the parent to show its bundles, one level down;
                // lblNumItems must hold a plain integer for int.Parse.
                numItems = int.Parse(((Label)e.Item.FindControl("lblNumItems")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowBundles, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylCashLetter")).Text, numItems);
                break;
            case "ShowDuplicates":
                // Counts come back from the link text, so empty or non-numeric text makes
                // int.Parse throw a FormatException.
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylDuplicates")).Text);
                // A link showing 3 therefore requests 6 items.
                numItems *= 2; // there are in 2 sets of returns for each duplicate
                NotifyParent(BrowseEventArgs.BrowseAction.ShowDuplicateChecks, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylCashLetter")).Text, numItems);
                break;
            case "ShowDupsReturned":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylDupsReturned")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowDupsReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylCashLetter")).Text, numItems);
                break;
            case "ShowWaitingReview":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylWaitingReview")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowWaitingReview, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylCashLetter")).Text, numItems);
                break;
            case "ShowMarkedReturn":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylMarkedReturn")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowMarkedReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylCashLetter")).Text, numItems);
                break;
            case "ShowReturned":
                numItems = int.Parse(((LinkButton)e.Item.FindControl("hylReturned")).Text);
                NotifyParent(BrowseEventArgs.BrowseAction.ShowReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylCashLetter")).Text, numItems);
                break;
        }

    }
    public void DisplayCashLetters(long iFileID)
    {
        // The unchecked cast wraps identifiers above int.MaxValue; storing comes before DataBind
        // because binding raises odsCashLetters_Selecting.
        FileID = (int)iFileID;
        rptCashLetters.DataBind();
    }

    protected void odsCashLetters_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        QueryOptions qo = new QueryOptions();
        qo.QueryRows = EQueryRows.All;
        e.InputParameters["o"] = qo;
        e.InputParameters["FileID"] = FileID;
        // Requests all rows with activeOnly false; the keys o, FileID and activeOnly must match
        // the select method's parameter names.
        e.InputParameters["activeOnly"] = false;
    }
    public bool IsInclearingReturnFileMode
    {
        get
        {
            // True only for an exact, case-sensitive M=InReturns; a missing key gives null and so
            // false.
            return (Request.QueryString["M"] == "InReturns");
        }
    }

    protected void odsCashLetters_Selected(object sender, ObjectDataSourceStatusEventArgs e)
    {
        // Zero summaries hide the repeater and show lblNoneFound.
        List<ItemSummary> itemSummary = (List<ItemSummary>)e.ReturnValue;
        rptCashLetters.Visible = (itemSummary.Count > 0);
        lblNoneFound.Visible = (itemSummary.Count == 0);
    }
    protected void odsCashLetters_DataBinding(object sender, EventArgs e)
    {

    }
    
}
