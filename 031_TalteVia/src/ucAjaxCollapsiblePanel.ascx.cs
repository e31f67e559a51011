using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.Script.Serialization;
using System.Web.Security;
using MelsaRia.X9SQL;
using GaltaVia;

public partial class ucAjaxCollapsiblePanel : System.Web.UI.UserControl
{
    /// <summary>
    /// Raised when content must be (re)loaded; if no handler is attached the content is still
    /// marked loaded.
    /// </summary>
    public event EventHandler LoadContent;

    /// <summary>
    /// When Not Null the ContentVisible default value and the ContentVisible state are both based on UiDefaults.Visibility[UiDefaultsKey]
    /// </summary>
    public string UiDefaultsKey { get; set; }

    /// <summary>
    /// If true the panel content will be expanded by default. If the UiDefaults dictionary contains a key for this panel, that state is 
    /// used instead.
    /// </summary>
    public bool ContentVisibleByDefault
    {
        // Missing ViewState entry means expanded, so panels default to open.
        get { return (ViewState["ContentVisibleByDefault"] == null) ? true : (bool)ViewState["ContentVisibleByDefault"]; }
        set { ViewState["ContentVisibleByDefault"] = value; }
    }

    [TemplateContainer(typeof(TemplateContainer))]
    [TemplateInstance(TemplateInstance.Single)]
    [PersistenceModeAttribute(PersistenceMode.InnerProperty), Browsable(true), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
    public ITemplate HeaderTemplate { get; set; }

    [TemplateContainer(typeof(TemplateContainer))]
    [TemplateInstance(TemplateInstance.Single)]
    [PersistenceModeAttribute(PersistenceMode.InnerProperty), Browsable(true), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)]
    public ITemplate ContentTemplate { get; set; }

    /// <summary>
    /// The CSS class for the collapsible panel as a whole. The Accordian class expands
    /// panels to fill the width of their container.
    /// </summary>
    public string CssClass
    {
        get { return (ViewState["CssClass"] == null) ? "Accordion" : (string)ViewState["CssClass"]; }
        set { ViewState["CssClass"] = value; }
    }

    /// <summary>
    /// The CSS class for the header section of the panel.
    /// </summary>
    public string HeaderCssClass
    {
        get { return (ViewState["HeaderCssClass"] == null) ? "AccordionHeader" : (string)ViewState["HeaderCssClass"]; }
        set { ViewState["HeaderCssClass"] = value; }
    }

    /// <summary>
    /// The CSS class for both the entire panel and the header (separately) when the content is expanded.
    /// </summary>
    public string HeaderSelectedCssClass
    {
        get { return (ViewState["HeaderSelectedCssClass"] == null) ? "AccordionHeaderSelected" : (string)ViewState["HeaderSelectedCssClass"]; }
        set { ViewState["HeaderSelectedCssClass"] = value; }
    }

    /// <summary>
    /// When TRUE, the panel header refreshes anytime the panel content gets updated.
    /// This can be used to display dynamic counts in the header.
    /// </summary>
    public bool RefreshHeaderOnContentRefresh
    {
        get { return (ViewState["RefreshHeaderOnContentRefresh"] == null) ? false : (bool)ViewState["RefreshHeaderOnContentRefresh"]; }
        set { ViewState["RefreshHeaderOnContentRefresh"] = value; }
    }

    /// <summary>
    /// True when the content section is shown
    /// </summary>
    public bool ContentVisible
    {
        get { return (pnlContent != null) && pnlContent.Visible == true; }
    }

    /// <summary>
    /// When Content is visible the parent will load the content data. This flag remembers whether the child panel data
    /// has been loaded.
    /// </summary>
    public bool ContentLoaded
    {
        get { return (ViewState["ContentLoaded"] == null) ? false : (bool)ViewState["ContentLoaded"]; }
        protected set { ViewState["ContentLoaded"] = value; }
    }

    /// <summary>
    /// Ensures the stored per-user visibility is applied only once; later toggles come from the
    /// buttons and are not overwritten on postback.
    /// </summary>
    protected bool ContentVisibilityInitialized
    {
        get { return (ViewState["ContentVisibilityInitialized"] == null) ? false : (bool)ViewState["ContentVisibilityInitialized"]; }
        set { ViewState["ContentVisibilityInitialized"] = value; }
    }

    /// <summary>
    /// Forces the panel to resend the content on next expand even if the content is already loaded.
    /// </summary>
    public void ResetContent()
    {
        // Clearing the flag makes the next ShowContent call LoadContent again.
        ContentLoaded = false;

        // If content is expanded, refresh it immediately
        if (pnlContent.Visible)
        {
            ReloadContent();
        }
    }


    public void ForceRefresh()
    {
        ResetContent();
        // Both update panels are pushed so the header can reflect counts changed by the reload.
        pnlHeaderUpdatePanel.Update();
        pnlContentUpdatePanel.Update();
    }

    public void ShowError(string message)
    {
        pnlErrorMessage.Visible = true;
        ltlErrorMessage.Text = message;
    }

    protected override void OnLoad(EventArgs e)
    {
        base.OnLoad(e);

        // Workaround for a .NET framework limitation that doesn't allow template instances to 
        // be automatically created.
        if ((HeaderTemplate != null) && (plcHeader != null) && (plcHeader.Controls.Count == 0))
        {
            var HeaderContainer = new TemplateContainer();
            HeaderTemplate.InstantiateIn(HeaderContainer);
            plcHeader.Controls.Add(HeaderContainer);
        }

        if ((ContentTemplate != null) && (plcContent != null) && (plcContent.Controls.Count == 0))
        {
            var ContentContainer = new TemplateContainer();
            ContentTemplate.InstantiateIn(ContentContainer);
            plcContent.Controls.Add(ContentContainer);
        }

        // Include Javascript functions to save scroll position
        this.Page.ClientScript.RegisterClientScriptInclude("AjaxCollapsiblePanel.js", VirtualPathUtility.ToAbsolute("~/js/AjaxCollapsiblePanel.js"));

        // It appears the ScriptManager does not directly register additions of child user controls
        // that are added to an updatepanel in a manner that allows the header to get updated during
        // an async postback of some parent control (for example, clicking on an option that generates
        // a postback that includes an UpdatePanel for a group of items). Since we can't simply do
        // an UpdatePanel nested in an UpdatePanel the best
        // appears to be explicitly telling ScriptManager on an async postback to update this panel.
        // What appears to be happening is that the postback details are used to construct some
        // version of an aspx resource file, and then actual client content elements to refresh
        // are identified from there. And if content elements are identified that the ScriptManager
        // doesn't know are identified to be refreshed, they don't actually get updated in the
        // UI. Primarily need to do this for "RefreshHeaderOnContentRefresh", but in some cases
        // there may be a performance advantage to showing/updating the header in a larger
        // update panel, for example in the child items repeater that includes this panel.
        if (RefreshHeaderOnContentRefresh && (pnlHeaderUpdatePanel != null))
        {
            ScriptManager CurrentMgr = ScriptManager.GetCurrent(Page);
            if ((CurrentMgr != null) && CurrentMgr.IsInAsyncPostBack)
            {
                // Only during an async postback, and only when RefreshHeaderOnContentRefresh is
                // set, is the header panel forced into the response.
                pnlHeaderUpdatePanel.Update();
            }
        }
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);

        // If we have a UiDefaultsKey and we haven't set the content visibility up, 
        // do it based on the user stored setting.
        if (Visible && !ContentVisibilityInitialized && !string.IsNullOrWhiteSpace(UiDefaultsKey))
        {
            bool userVisibility = Globals.CurrentUser.ItemOptions.UiDefaults.GetVisibility(UiDefaultsKey, ContentVisibleByDefault);
            if (userVisibility)
            {
                // Selecting index 0 keeps the accordion's expanded pane in step with the content
                // shown server-side.
                accordion.SelectedIndex = 0;
                ShowContent();
            }
            ContentVisibilityInitialized = true;
        }
    }



    protected void btnShowContent_OnClick(object sender, EventArgs e)
    {
        ShowContent();
    }

    protected void btnHideContent_OnClick(object sender, EventArgs e)
    {
        HideContent();
    }

    private void ShowContent()
    {
        pnlContent.Visible = true;

        // A hidden control does not load content; ContentLoaded stays false so loading happens on
        // a later show.
        if (Visible && !ContentLoaded)
        {
            ReloadContent();
        }

        UpdateSettings(true);
    }

    private void HideContent()
    {
        pnlContent.Visible = false;
        UpdateSettings(false);
    }

    private void ReloadContent()
    {
        try
        {
            if (LoadContent != null)
            {
                LoadContent(this, EventArgs.Empty);
            }

            // Set only after the handler returns; on an exception the flag stays false and the
            // next show retries.
            ContentLoaded = true;
        }
        catch (Exception ex)
        {
            string Msg = "Error loading content.";
            new DBLogger().LogErrorMessage(ex, Msg);
            ShowError(Msg);
        }
    }

    /// <summary>
    /// Persists the visibility for this user only when it differs from the stored or default value,
    /// avoiding a database write per click.
    /// </summary>
    private void UpdateSettings(bool visible)
    {
        try
        {
            // If we don't have a key then there is nothing to do
            if (string.IsNullOrWhiteSpace(UiDefaultsKey))
            {
                return;
            }

            var user = Globals.CurrentUser;

            // Get the current visibility
            bool currentVisibility = Globals.CurrentUser.ItemOptions.UiDefaults.GetVisibility(UiDefaultsKey, ContentVisibleByDefault);

            // If no change required, don't update
            if (currentVisibility == visible)
            {
                return;
            }

            // Writing the dictionary entry overrides ContentVisibleByDefault for this key from
            // then on.
            user.ItemOptions.UiDefaults.Visibility[UiDefaultsKey] = visible;
            new X9User(Globals.ConnectionString).Update(user);
        }
        catch (Exception ex)
        {
            // Save failures are logged only; the panel state on screen is already changed.
            new DBLogger().LogErrorMessage(ex, "Error updating user item options.");
        }
    }

    public class TemplateContainer : Control, INamingContainer
    {
    }
}
