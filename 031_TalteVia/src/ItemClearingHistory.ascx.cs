/*
 * Shows clearing history for a return item in grdClearingHistory inside ucAjaxCollapsiblePanel.
 * DisplayClearingHistory stores the ID in ViewState and resets the panel; when the panel raises
 * OnLoadContent, ReloadClearingHistory queries with QueryOptions Top set to 20 and binds the list.
 * A missing EndorsingBankRoutingNum, like any query failure, is logged and shown in the panel.
 */
using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public partial class ucItemClearingHistory : UserControl
{
    /// <summary>
    /// Item ID, required
    /// </summary>
    protected long? ReturnItemID
    {
        get { return (long?)ViewState["ReturnItemID"]; }
        set { ViewState["ReturnItemID"] = value; }
    }

    public void DisplayClearingHistory( long? returnItemID)
    {
        ReturnItemID = returnItemID;
        this.ucAjaxCollapsiblePanel.ResetContent();
    }

    protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
    {
        ReloadClearingHistory();
    }

    /// <summary>
    /// Redraw the clearing history list
    /// </summary>
    private void ReloadClearingHistory()
    {
        try
        {
            // Checked before querying so a missing setting is logged with a clear message rather
            // than a query error.
            if (string.IsNullOrEmpty(Globals.EndorsingBankRoutingNum))
                throw new Exception("Configuration for EndorsingBankRoutingNum is not setup");
            X9Query query = new X9Query(Globals.ConnectionString);
            var option = new QueryOptions(){Top = 20};
            List<ItemDetail> displayHistory = query.GetClearingHistory(option,EByID.ItemID, ReturnItemID, Globals.EndorsingBankRoutingNum, false);

            grdClearingHistory.DataSource = displayHistory;
            grdClearingHistory.DataBind();
        }
        catch (Exception ex)
        {
            string error = "Error loading item clearing history.";
            new DBLogger("Item Detail").LogErrorMessage(ex, error);
            this.ucAjaxCollapsiblePanel.ShowError(error);
        }
     
    }


}
