/*
 * Lists the cash letter summaries of one file in a repeater and turns a click on a row into a
 * drill-down request to the parent page. On the first display it recalculates the item summaries
 * grouped by cash letter. DisplayCashLetters stores the file ID and binds the repeater, which
 * makes the object data source run its Selecting handler; that handler reads the stored ID. Each
 * bound row shows a link where a count is above zero and a plain label where it is zero. The
 * command handler parses the clicked count and passes it to NotifyParent with the row's ID and
 * cash letter text.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class ucBrowseCashLetters : BrowseBaseControl
{
  // Variables.
  private int FileID;
  /// <summary>
  /// Indicate which browse level will receive double clicks.
  /// </summary>
  protected override GaltaVia.BrowseEventArgs.BrowseLevel BrowseLevel
  {
    get
    {
      return GaltaVia.BrowseEventArgs.BrowseLevel.CashLetter;
    }
  }

  protected void Page_Load(object sender, EventArgs e)
  {
    // Only the first request recalculates the summaries, so postbacks from row clicks do not
    // repeat that work.
    if (!this.Page.IsPostBack)
    {
      // On the initial display, refresh our calculations.
      X9Calc.RecalcItemSummary(X9Settings.ConnectionString, EGroupBy.CashLetter, false, false, null);
    }
  }

  protected void rptCashLetters_ItemDataBound(object sender, RepeaterItemEventArgs e)
  {
    // Find the link buttons for navigation.
    if (e.Item.DataItem == null) return;
    // The cast matches the List<ItemSummary> that odsCashLetters_Selected expects the data source
    // to return.
    ItemSummary oISDataRow = (ItemSummary)e.Item.DataItem;

    LinkButton hylDuplicates = (LinkButton)e.Item.FindControl("hylDuplicates");
    // In each pair the link shows for a count above zero and the label for zero, so only nonzero
    // counts can be clicked. A negative count would hide both.
    hylDuplicates.Visible = oISDataRow.NumDuplicateItemsDetected > 0;
    Label lblDuplicates = (Label)e.Item.FindControl("lblDuplicates");
    lblDuplicates.Visible = oISDataRow.NumDuplicateItemsDetected == 0;

    LinkButton hylDupsReturned = (LinkButton)e.Item.FindControl("hylDupsReturned");
    hylDupsReturned.Visible = oISDataRow.NumDuplicateItemsReturned > 0;
    Label lblDupsReturned = (Label)e.Item.FindControl("lblDupsReturned");
    lblDupsReturned.Visible = oISDataRow.NumDuplicateItemsReturned == 0;

    LinkButton hylMarkedReturn = (LinkButton)e.Item.FindControl("hylMarkedReturn");
    hylMarkedReturn.Visible = oISDataRow.NumItemsMarkedForReturn > 0;
    Label lblMarkedReturn = (Label)e.Item.FindControl("lblMarkedReturn");
    lblMarkedReturn.Visible = oISDataRow.NumItemsMarkedForReturn == 0;

    LinkButton hylWaitingReview = (LinkButton)e.Item.FindControl("hylWaitingReview");
    hylWaitingReview.Visible = oISDataRow.NumItemsWaitingReview > 0;
    Label lblWaitingReview = (Label)e.Item.FindControl("lblWaitingReview");
    lblWaitingReview.Visible = oISDataRow.NumItemsWaitingReview == 0;

    LinkButton hylReturned = (LinkButton)e.Item.FindControl("hylReturned");
    hylReturned.Visible = oISDataRow.NumItemsReturned > 0;
    Label lblReturned = (Label)e.Item.FindControl("lblReturned");
    lblReturned.Visible = oISDataRow.NumItemsReturned == 0;
  }

  protected void rptCashLetters_ItemCommand(object source, RepeaterCommandEventArgs e)
  {
    int numItems;
    // With each option we process, we tell a listener in our parent to populate the details list at
    // whatever columns it wants to, then we return out of there.
    Session["Drilling"] = "true";
    // The session flag is set before the switch, so it is set even for a command name that no case
    // matches.
    switch (e.CommandName)
    {
      case "Select":
        // Select reads its count from the lblNumItems label, while the other cases read the text
        // of their own link. int.Parse throws if that text is not an integer.
        numItems = int.Parse(((Label)e.Item.FindControl("lblNumItems")).Text);
        NotifyParent(BrowseEventArgs.BrowseAction.ShowBundles, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylCashLetter")).Text, numItems);
        break;
      case "ShowDuplicates":
        numItems = int.Parse(((LinkButton)e.Item.FindControl("hylDuplicates")).Text);
        // The double entries in the item table should count separately.
        numItems = numItems * 2;
        NotifyParent(BrowseEventArgs.BrowseAction.ShowDuplicates, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylCashLetter")).Text, numItems);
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
        NotifyParent(BrowseEventArgs.BrowseAction.ShowMarkedReturn, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylCashLetter")).Text, numItems);
        break;
      case "ShowReturned":
        numItems = int.Parse(((LinkButton)e.Item.FindControl("hylReturned")).Text);
        NotifyParent(BrowseEventArgs.BrowseAction.ShowReturned, int.Parse(e.CommandArgument.ToString()), ((LinkButton)e.Item.FindControl("hylCashLetter")).Text, numItems);
        break;
    }
  }

  public void DisplayCashLetters(long iFileID)
  {
    // Set up our filters.
    FileID = (int)iFileID;
    // Cause the control to now repaint.
    rptCashLetters.DataBind();
  }

  protected void odsCashLetters_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
  {
    // Tell the processing layer what all options to use.
    QueryOptions o = new QueryOptions();
    o.QueryRows = EQueryRows.All; // Do not allow a query option to prevent us from returning all rows.
    e.InputParameters["o"] = o;
    // FileID is a plain field and is not kept across requests. It is 0 unless DisplayCashLetters
    // ran earlier in the same request.
    e.InputParameters["FileID"] = FileID;
    e.InputParameters["activeOnly"] = false;
  }

  protected void odsCashLetters_Selected(object sender, ObjectDataSourceStatusEventArgs e)
  {
    List<ItemSummary> listISD = (List<ItemSummary>)e.ReturnValue;

    // Set repeater visible to true if we have rows.
    rptCashLetters.Visible = listISD.Count > 0;
    // Only one of the two is visible: the repeater when rows exist, or the none-found label when
    // the list is empty.
    lblNoneFound.Visible = listISD.Count == 0;
  }

  protected void odsCashLetters_DataBinding(object sender, EventArgs e)
  {
  }
}
