/*
 * Shows a return item's clearing history in a grid inside a collapsible panel, loading it only
 * when the panel asks for content. DisplayClearingHistory stores the item ID in view state and
 * resets the panel, so the ID is still available on the later request that raises OnLoadContent.
 */
using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class ucItemClearingHistory : System.Web.UI.UserControl
{
	protected long? ReturnItemID
	{
		get { return (long?)ViewState["ReturnItemID"]; }
		set { ViewState["ReturnItemID"] = value; }
	}

	public void DisplayClearingHistory(long? returnItemID)
	{
		ReturnItemID = returnItemID;
		// Only load the content when the control is displayed
		ucAjaxCollapsiblePanel.ResetContent();
	}

	protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
	{
		ReloadClearingHistory();
	}

	private void ReloadClearingHistory()
	{
		try
		{
			if (String.IsNullOrEmpty(Globals.EndorsingBankRoutingNum))
				throw new System.Exception("Configuration for EndorsingBankRoutingNum is not setup");

			X9Query query = new X9Query(Globals.ConnectionString);
			// Limits the query to at most 20 history rows.
			QueryOptions qo = new QueryOptions() { Top = 20 };
			List<ItemHistoryInfo> clearingHistory = query.GetClearingHistory(qo, EByID.ReturnItemID, ReturnItemID, Globals.EndorsingBankRoutingNum, X9Settings.ReturnDeposits_Routing_InReturns_OutForwards, false);
			grdClearingHistory.DataSource = clearingHistory;
			grdClearingHistory.DataBind();
			// When this setting is off, the grid's Early Warning column header is relabelled User
			// Data.
			if(!X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
				Globals.ReLabelColumn(grdClearingHistory, "Early Warning", "User Data");
		}
		catch (Exception e)
		{
			// Failures are logged and shown inside the panel rather than passed on to the page.
			string message = "Error loading item clearing history.";
			DBLogger Logger = new DBLogger("Item Detail");
			Logger.LogErrorMessage(e, message);
			ucAjaxCollapsiblePanel.ShowError(message);
		}
	}

}
