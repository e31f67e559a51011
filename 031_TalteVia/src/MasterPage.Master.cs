/*
 * Main master page for signed-in pages. It keeps the page title and name in view state and reads
 * creator details and menu visibility from app settings, caching visibility in session. Messages
 * are collected in a table that appears with the first one. On the first request it picks a
 * horizontal or vertical menu, sets the titles, and adds a meta refresh that sends the browser to
 * the logout page when the session timeout elapses. On every load it removes the IE8 stylesheet
 * link unless the browser is IE with a version containing "8.".
 */
using System;
using System.Configuration;
using System.Linq;
using System.Web;
using System.Web.Configuration;
using System.Web.Hosting;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using GaltaVia;
using UtilityWeb;

public class X9MasterPage : System.Web.UI.MasterPage
{
    protected ContentPlaceHolder head;
    protected HtmlForm form1;
    protected ScriptManager ScriptManager1;
    protected Label lblPageTitle;
    protected LoginName LoginName1;
    protected HtmlGenericControl pnlLogoutInfo;
    protected LoginStatus LoginStatus1;
    protected Panel pnlHorizontalMenu;
    protected Menu mnuHorizontal;
    protected Panel pnlVerticalMenu;
    protected TreeView tvwMenu;
    protected HtmlTableCell Td1;
    protected Table tblMessage;
    protected ContentPlaceHolder ContentPlaceHolder1;
    protected SiteMapDataSource smdsMenu;
    protected Panel waitBox;
    protected Panel pnlConfirmationDialog;
    protected Panel pnlConfirmationDialogHeader;
    protected Button btnConfirmationDialogYes;
    protected Button btnConfirmationDialogNo;
    protected Button btnShowConfirmationDialog;

    private UtilityWeb.Functions util = new UtilityWeb.Functions();

    public double SessionTime
    {
        get
        {
            // Reads the sessionState timeout from the application's web.config, truncates it to
            // whole minutes and returns seconds. Example: a 20-minute timeout gives 1200.
            System.Configuration.Configuration config = WebConfigurationManager.OpenWebConfiguration(HostingEnvironment.ApplicationVirtualPath);
            SessionStateSection sessionState = (SessionStateSection)config.GetSection("system.web/sessionState");
            int time = (int)sessionState.Timeout.TotalMinutes;
            TimeSpan t = TimeSpan.FromMinutes(time);
            return t.TotalSeconds;
        }
    }

    public string PageTitle
    {
        get
        {
            return (string)ViewState["PageTitle"] ?? string.Empty;
        }
        set
        {
            ViewState["PageTitle"] = value;
            this.lblPageTitle.Text = value;
            this.Page.Title = value;
        }
    }

    public string PageName
    {
        get
        {
            return (string)ViewState["PageName"] ?? string.Empty;
        }
        set
        {
            ViewState["PageName"] = value;
        }
    }

    // Refers to the image that appears on the Top of the screen in the Site.Master

    public string WebSiteLogo
    {
        get
        {
            return (VirtualPathUtility.ToAbsolute(Globals.SystemLogoUrl));
        }
        set
        {
            ConfigurationManager.AppSettings["WebSiteLogo"] = value;

        }
    }

    public string CreatedBy
    {
        get
        {
            return ConfigurationManager.AppSettings["CreatedBy"] ?? string.Empty;
        }
        set
        {
            ConfigurationManager.AppSettings["CreatedBy"] = value;
        }
    }

    public string Creator
    {
        get
        {
            return ConfigurationManager.AppSettings["Creator"] ?? string.Empty;
        }
        set
        {
            ConfigurationManager.AppSettings["Creator"] = value;
        }
    }

    public string CreatorURL
    {
        get
        {
            return ConfigurationManager.AppSettings["CreatorURL"] ?? string.Empty;
        }
        set
        {
            ConfigurationManager.AppSettings["CreatorURL"] = value;
        }
    }

    public int LoggedInUserID
    {
        get
        {
            return (int)(ViewState["LoggedInUserID"] ?? 0);
        }
        set
        {
            ViewState["LoggedInUserID"] = value;
        }
    }

    public bool ShowMenu
    {
        get
        {
            try
            {
                // A missing session value makes the cast throw. The catch then derives the flag
                // from ShowPublicMenu, where "yes" in any case means true, and stores it in
                // session.
                return (bool)Session["ShowPublicMenu"];
            }
            catch
            {
                bool showMenu = (ConfigurationManager.AppSettings["ShowPublicMenu"].ToLower().Equals("yes") ? true : false);
                Session.Remove("ShowPublicMenu");
                Session.Add("ShowPublicMenu", showMenu);
                return showMenu;
            }
        }
        set
        {
            Session["ShowPublicMenu"] = value;
        }
    }

    public void PostMessageList(string[] MessageList)
    {
        // Messages are added in array order through PostMessage, so the header row appears only
        // once.
        foreach (string s in MessageList)
        {
            PostMessage(s);
        }
    }

    public void PostMessage(string Message)
    {
        TableRow row = new TableRow();
        TableCell cell = new TableCell();
        // The first message into an empty table adds a bold "Messages:" header row before it.
        // Example: two messages into an empty table leave three rows.
        if (this.tblMessage.Rows.Count == 0)
        {
            cell.Text = "Messages:";
            cell.Font.Bold = true;
            row.Cells.Add(cell);
            this.tblMessage.Rows.Add(row);
            row = new TableRow();
            cell = new TableCell();
        }
        // Each message gets its own row, with its text wrapped in an li element.
        cell.Text = string.Format("<li>{0}</li>", Message);
        row.Cells.Add(cell);
        this.tblMessage.Rows.Add(row);
        this.tblMessage.Visible = true;
        ResetScrollPosition();
    }

    public void ResetScrollPosition()
    {
        var scriptManager = ScriptManager.GetCurrent(Page);
        // This is skipped during an async postback, where scripts registered through
        // Page.ClientScript are not sent to the browser. The fixed key means repeated calls in one
        // request register the script once.
        if (scriptManager == null || !scriptManager.IsInAsyncPostBack)
        {
            Page.ClientScript.RegisterStartupScript(GetType(), "ResetScrollPosition", "ResetAspNetScrollPosition();", true);
        }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        this.pnlLogoutInfo.Visible = false;

        if (this.Request.Browser.Browser != "IE" || !this.Request.Browser.Version.Contains("8."))
        {
            var ie8StylePath = string.Format("~/App_Themes/{0}/02-master-IE8.css", this.Page.Theme);
            // The matches are collected into a list first, so removing them does not modify
            // Header.Controls while it is being enumerated. Every link whose Href starts with the
            // theme's IE8 path is removed.
            var links = this.Page.Header.Controls
                .OfType<HtmlLink>()
                .Where(link => link.Href.StartsWith(ie8StylePath))
                .ToList();
            links.ForEach(l => this.Page.Header.Controls.Remove(l));
        }

        if (!this.Page.IsPostBack)
        {
            string MenuDirection = ConfigurationManager.AppSettings["MenuDirection"];

            // Only the exact value "Vertical" selects the vertical menu. Any other value, or none,
            // gives the horizontal menu, whose cell spans two columns.
            if (MenuDirection == "Vertical")
            {
                this.pnlHorizontalMenu.Visible = false;
                this.pnlVerticalMenu.Visible = true;
                this.Td1.ColSpan = 1;
            }
            else
            {
                this.pnlHorizontalMenu.Visible = true;
                this.pnlVerticalMenu.Visible = false;
                this.Td1.ColSpan = 2;
            }

            this.lblPageTitle.Text = PageTitle;
            this.Page.Title = "X9 Image Clearing: " + PageTitle;

            HtmlMeta meta = new HtmlMeta();
            meta.HttpEquiv = "refresh";
            // Example: 1200 seconds gives "1200; url=..\AMP\Logout.aspx", so an idle page
            // navigates to logout once the session timeout passes.
            meta.Content = SessionTime.ToString() + "; url=..\\AMP\\Logout.aspx";
            this.head.Controls.Add(meta);
        }
    }

    private string MenuLink(string Prefix, string PageName, string PageURL, bool Popup)
    {
        // Popup URLs are resolved from app-relative form and opened through window.open; Prefix is
        // prepended in both cases. Example: Popup false, Prefix "", PageURL "a.aspx" and PageName
        // "Home" give <a href='a.aspx'>Home</a>.
        if (Popup)
        {
            PageURL = this.Page.ResolveUrl(PageURL);
        }
        string Result;
        if (Popup)
        {
            Result = String.Format("<a href=\"javascript:window.open('{0}{1}','','')\">{2}</a>", Prefix, PageURL, PageName);
        }
        else
        {
            Result = String.Format("<a href='{0}{1}'>{2}</a>", Prefix, PageURL, PageName);
        }
        return Result;
    }
}
