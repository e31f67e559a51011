/*
 * Wraps a header template and a content template in an accordion with separate update panels for
 * header and body, loading the body only when it is first shown. OnLoad puts each template into
 * its placeholder and registers the client script. Show and hide buttons switch the content panel.
 * Showing raises LoadContent once, until ResetContent clears the ContentLoaded flag kept in
 * ViewState. When UiDefaultsKey is set, OnPreRender applies the user's stored visibility a single
 * time, and each toggle writes the new state back to the user record.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.ComponentModel;
using MelsaRia.X9SQL;
using GaltaVia;

public class ucAjaxCollapsiblePanel : System.Web.UI.UserControl
{
    /// <summary>
    /// Naming container for instantiated templates, so control IDs inside the header and content
    /// templates are scoped to this instance and do not clash with other panels on the page.
    /// </summary>
    public class TemplateContainer : Control, INamingContainer
    {
        #region Constructors

        public TemplateContainer()
        {
        }

        #endregion
    }

    protected PlaceHolder plcHeader;
    protected UpdatePanel pnlHeaderUpdatePanel;
    protected Button btnShowContent;
    protected Button btnHideContent;
    protected Panel pnlContentLoading;
    protected PlaceHolder plcContent;
    protected Literal ltlErrorMessage;
    protected Panel pnlErrorMessage;
    protected Panel pnlContent;
    protected UpdatePanel pnlContentUpdatePanel;
    protected AjaxControlToolkit.Accordion accordion;

    #region Public Events

    public event EventHandler LoadContent;

    #endregion

    #region Public Properties

    // This is a unique key passed in from the page, used for auto-storage of context-specific UI defaults. If present, we use it to cache the visibility state of the user's last content expansion action.
    // When enabled, we instead use the last-stored visibility (up to the ContentVisibleByDefault attribute) when initializing the ContentVisible initial value.
    // Note that if no key is present, we just ignore the cache routine altogether and rely on normal control behavior.
    public string UiDefaultsKey
    {
        get;
        set;
    }

    /// <summary>
    /// Falls back to true when never set; it is the default passed to the stored-visibility lookup
    /// when the user has no saved value for UiDefaultsKey.
    /// </summary>
    public bool ContentVisibleByDefault
    {
        get { return ViewState["ContentVisibleByDefault"] == null ? true : (bool)ViewState["ContentVisibleByDefault"]; }
        set { ViewState["ContentVisibleByDefault"] = value; }
    }

    [TemplateContainer(typeof(TemplateContainer))]
    [TemplateInstance(TemplateInstance.Single)]
    [PersistenceMode(PersistenceMode.InnerProperty)]
    [Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    public ITemplate ContentTemplate
    {
        get;
        set;
    }

    public string CssClass
    {
        get { return ViewState["CssClass"] == null ? "Accordion" : (string)ViewState["CssClass"]; }
        set { ViewState["CssClass"] = value; }
    }

    public string HeaderCssClass
    {
        get { return ViewState["HeaderCssClass"] == null ? "AccordionHeader" : (string)ViewState["HeaderCssClass"]; }
        set { ViewState["HeaderCssClass"] = value; }
    }

    public string HeaderSelectedCssClass
    {
        get { return ViewState["HeaderSelectedCssClass"] == null ? "AccordionHeaderSelected" : (string)ViewState["HeaderSelectedCssClass"]; }
        set { ViewState["HeaderSelectedCssClass"] = value; }
    }

    [TemplateContainer(typeof(TemplateContainer))]
    [TemplateInstance(TemplateInstance.Single)]
    [PersistenceMode(PersistenceMode.InnerProperty)]
    [Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    public ITemplate HeaderTemplate
    {
        get;
        set;
    }

    public bool RefreshHeaderOnContentRefresh
    {
        get { return ViewState["RefreshHeaderOnContentRefresh"] == null ? false : (bool)ViewState["RefreshHeaderOnContentRefresh"]; }
        set { ViewState["RefreshHeaderOnContentRefresh"] = value; }
    }

    /// <summary>
    /// Reads the live panel state rather than ViewState, so it reports false before child controls
    /// exist and reflects any ShowContent or HideContent call made earlier in the request.
    /// </summary>
    public bool ContentVisible
    {
        get { return pnlContent != null && pnlContent.Visible; }
    }

    /// <summary>
    /// Kept in ViewState so it survives postbacks; ShowContent checks it to avoid raising
    /// LoadContent every time the panel is reopened.
    /// </summary>
    public bool ContentLoaded
    {
        get { return ViewState["ContentLoaded"] == null ? false : (bool)ViewState["ContentLoaded"]; }
        protected set { ViewState["ContentLoaded"] = value; }
    }

    // Determines whether the initial visible state has been determined. We do this one time in the pre-render stage of the control if a valid UiDefaultsKey.
    protected bool ContentVisibilityInitialized
    {
        get { return ViewState["ContentVisibilityInitialized"] == null ? false : (bool)ViewState["ContentVisibilityInitialized"]; }
        set { ViewState["ContentVisibilityInitialized"] = value; }
    }

    #endregion

    #region Public Methods

    /// <summary>
    /// Clearing the flag while the panel is hidden defers the reload to the next ShowContent; if
    /// the panel is open, the content is reloaded immediately.
    /// </summary>
    public void ResetContent()
    {
        ContentLoaded = false;
        if (pnlContent.Visible)
            ReloadContent();
    }

    public void ForceRefresh()
    {
        ResetContent();

        // Update the header and body update panels and fire their AJAX callbacks so the UI reflects any changes to content that have been made.
        pnlHeaderUpdatePanel.Update();
        pnlContentUpdatePanel.Update();
    }

    public void ShowError(string message)
    {
        pnlErrorMessage.Visible = true;
        ltlErrorMessage.Text = message;
    }

    #endregion

    #region Overrides

    protected override void OnLoad(EventArgs e)
    {
        base.OnLoad(e);

        // Instantiates only into an empty placeholder, so a template is never added twice to the
        // same placeholder.
        if (HeaderTemplate != null && plcHeader != null && plcHeader.Controls.Count == 0)
        {
            TemplateContainer tempCont = new TemplateContainer();
            HeaderTemplate.InstantiateIn(tempCont);
            plcHeader.Controls.Add(tempCont);
        }

        if (ContentTemplate != null && plcContent != null && plcContent.Controls.Count == 0)
        {
            TemplateContainer tempCont = new TemplateContainer();
            ContentTemplate.InstantiateIn(tempCont);
            plcContent.Controls.Add(tempCont);
        }

        // The include is registered under a fixed key, so several panels on one page emit the
        // script reference only once.
        Page.ClientScript.RegisterClientScriptInclude("AjaxCollapsiblePanel.js", VirtualPathUtility.ToAbsolute("~/js/AjaxCollapsiblePanel.js"));

        // On an asynchronous postback the header panel is refreshed together with the content, so
        // header text that depends on the content stays in step; a full postback re-renders
        // everything anyway.
        if (RefreshHeaderOnContentRefresh && pnlHeaderUpdatePanel != null)
        {
            var scriptMgr = ScriptManager.GetCurrent(Page);
            if (scriptMgr != null && scriptMgr.IsInAsyncPostBack)
                pnlHeaderUpdatePanel.Update();
        }
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);

        // Runs once per control lifetime because the flag lives in ViewState, so later postbacks
        // do not override the user's own toggles. It is skipped when the control is hidden or has
        // no key. If the stored value is false, the content is left as it is, but the flag is
        // still set.
        if (Visible && !ContentVisibilityInitialized && !string.IsNullOrWhiteSpace(UiDefaultsKey))
        {
            bool visibleByDefault = Globals.CurrentUser.ItemOptions.UiDefaults.GetVisibility(UiDefaultsKey, ContentVisibleByDefault);
            if (visibleByDefault)
            {
                // Opens the first accordion pane so the accordion matches the content shown by
                // ShowContent.
                accordion.SelectedIndex = 0;
                ShowContent();
            }
            ContentVisibilityInitialized = true;
        }
    }

    #endregion

    #region Event Handlers

    protected void btnShowContent_OnClick(object sender, EventArgs e)
    {
        ShowContent();
    }

    protected void btnHideContent_OnClick(object sender, EventArgs e)
    {
        HideContent();
    }

    #endregion

    #region Private Methods

    private void ShowContent()
    {
        pnlContent.Visible = true;

        // Content is not loaded while the whole control is hidden; ContentLoaded then stays false,
        // so a later show loads it.
        if (Visible && !ContentLoaded)
            ReloadContent();

        UpdateSettings(true);
    }

    private void HideContent()
    {
        pnlContent.Visible = false;

        UpdateSettings(false);
    }

    /// <summary>
    /// ContentLoaded becomes true only if every handler returns without throwing, and with no
    /// subscribers it is set at once. On an exception the error is logged and shown in the panel,
    /// and the flag stays false, so the next show tries the load again.
    /// </summary>
    private void ReloadContent()
    {
        try
        {
            if (LoadContent != null)
                LoadContent(this, EventArgs.Empty);
            ContentLoaded = true;
        }
        catch (Exception ex)
        {
            string message = "Error loading content.";
            new DBLogger().LogErrorMessage(ex, message);
            ShowError(message);
        }
    }

    /// <summary>
    /// Writes to the database only when the new state differs from the stored one, where an
    /// unstored value counts as ContentVisibleByDefault. For example, with the default true and
    /// nothing saved, showing returns early, while hiding stores false and saves the user. Errors
    /// are logged and swallowed, so a failed save never blocks the toggle itself.
    /// </summary>
    private void UpdateSettings(bool visible)
    {
        try
        {
            if (string.IsNullOrWhiteSpace(UiDefaultsKey))
                return;

            UserInfo user = Globals.CurrentUser;

            bool currentVisible = user.ItemOptions.UiDefaults.GetVisibility(UiDefaultsKey, ContentVisibleByDefault);
            if (currentVisible == visible)
                return;

            user.ItemOptions.UiDefaults.Visibility[UiDefaultsKey] = visible;
            new X9User(Globals.ConnectionString).Update(user);
        }
        catch (Exception ex)
        {
            new DBLogger().LogErrorMessage(ex, "Error updating user item options.");
        }
    }

    #endregion
}
