/*
 * Shows the ICL details of one item inside a collapsible panel. A caller passes the item to
 * DisplayIclInformation, which keeps it in session and resets the panel. The panel's load-content
 * event then binds the item to the form, and any failure is logged and shown in the panel. A click
 * on the return reference link is passed on to subscribers of ReturnReferenceNumberClicked.
 */
using System;
using System.Collections.Generic;
using System.Web.UI.WebControls;
using System.Web.UI;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

public partial class ucItemIclInformation : UserControl
{
    #region Public Events

    public event EventHandler ReturnReferenceNumberClicked;

    #endregion

    #region Public Properties

    protected ItemDetail ItemDetail
    {
        // Keyed by ClientID so each instance of the control on a page keeps its own item; `as`
        // yields null when the entry is missing.
        get { return Session[ClientID + "_ItemDetail"] as ItemDetail; }
        set { Session[ClientID + "_ItemDetail"] = value; }
    }

    #endregion

    #region Public Methods

    public void DisplayIclInformation(ItemDetail itemDetail)
    {
        ItemDetail = itemDetail;

        ucAjaxCollapsiblePanel.ResetContent();
    }

    #endregion

    #region Events

    protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
    {
        ReloadIclInformation();
    }

    protected void lnkReturnReferenceNumber_OnInit(object sender, EventArgs e)
    {
        // Registering the link for full postbacks keeps its click out of an asynchronous partial
        // update.
        var scriptManager = ScriptManager.GetCurrent(Page);
        if (scriptManager != null)
            scriptManager.RegisterPostBackControl((Control)sender);
    }

    protected void lnkReturnReferenceNumber_OnClick(object sender, EventArgs e)
    {
        if (ReturnReferenceNumberClicked != null)
            ReturnReferenceNumberClicked(this, EventArgs.Empty);
    }

    #endregion

    #region Methods

    private void ReloadIclInformation()
    {
        try
        {
            // The form view needs an enumerable source, so the single item is wrapped in a
            // one-element list.
            var pagedList = new List<ItemDetail>() { ItemDetail };

            frmIclInformation.DataSource = pagedList;
            frmIclInformation.DataBind();
        }
        catch (Exception exception)
        {
            const string defaultErrorMessage = "Error loading item ICL information.";
            var sqlLogger = new DBLogger("Item Detail");
            sqlLogger.LogErrorMessage(exception, defaultErrorMessage);

            ucAjaxCollapsiblePanel.ShowError(defaultErrorMessage);
        }
    }
    #endregion
}
