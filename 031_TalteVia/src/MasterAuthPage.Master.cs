/*
 * Master page for the sign-in area. Page title and name live in view state, creator details come
 * from app settings, and menu visibility is cached in session. On the first request the title
 * label and browser title are set from PageTitle. Before rendering, the login status always reads
 * as not logged in.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;

public class X9MasterAuthPage : System.Web.UI.MasterPage
{
    protected ContentPlaceHolder head;
    protected System.Web.UI.HtmlControls.HtmlForm form;
    protected Label lblPageTitle;
    protected Literal lblLoginStatus;
    protected Panel pnlMessage;
    protected Literal ltlMessage;
    protected ContentPlaceHolder content;

    public string PageTitle
    {
        get
        {
            // Returns an empty string when no title has been stored. The setter also updates the
            // label and browser title immediately.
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
            return (VirtualPathUtility.ToAbsolute(GaltaVia.Globals.SystemLogoUrl));
        }
        set
        {
            System.Configuration.ConfigurationManager.AppSettings["WebSiteLogo"] = value;
        }
    }

    public string CreatedBy
    {
        get
        {
            return System.Configuration.ConfigurationManager.AppSettings["CreatedBy"] ?? string.Empty;
        }
        set
        {
            System.Configuration.ConfigurationManager.AppSettings["CreatedBy"] = value;
        }
    }

    public string Creator
    {
        get
        {
            return System.Configuration.ConfigurationManager.AppSettings["Creator"] ?? string.Empty;
        }
        set
        {
            System.Configuration.ConfigurationManager.AppSettings["Creator"] = value;
        }
    }

    public string CreatorURL
    {
        get
        {
            return System.Configuration.ConfigurationManager.AppSettings["CreatorURL"] ?? string.Empty;
        }
        set
        {
            System.Configuration.ConfigurationManager.AppSettings["CreatorURL"] = value;
        }
    }

    public int LoggedInUserID
    {
        get
        {
            // Defaults to 0 when no ID has been stored in view state.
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
                // When the session holds no bool under this key, the cast throws. The catch then
                // computes the flag from the ShowPublicMenu setting ("yes" in any case means true,
                // anything else false) and stores it for later calls.
                return (bool)Session["ShowPublicMenu"];
            }
            catch
            {
                bool showMenu = (System.Configuration.ConfigurationManager.AppSettings["ShowPublicMenu"].ToLower().Equals("yes") ? true : false);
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

    protected void Page_Load(object sender, System.EventArgs e)
    {
        if (!Page.IsPostBack)
        {
            this.lblPageTitle.Text = PageTitle;
            // On the first request the browser title gets the "X9 Image Clearing: " prefix,
            // replacing the plain title written by the PageTitle setter.
            this.Page.Title = "X9 Image Clearing: " + PageTitle;
        }
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);
        this.lblLoginStatus.Text = "You are not currently logged in.";
    }

    public void ShowMessage(string message)
    {
        // Each call replaces the previous message rather than adding to it, and the panel stays
        // hidden until a message is set.
        ltlMessage.Text = message;
        pnlMessage.Visible = true;
    }
}
