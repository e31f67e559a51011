/*
 * Supplies the shared master page. Content pages set PageTitle, PageName and LoggedInUserID, which
 * persist in ViewState across postbacks, and they post user messages into a message table that
 * also triggers a client scroll reset. On each load the master drops the IE 8 stylesheet for other
 * browsers, and on the first request it picks the menu layout from configuration and applies a
 * prefixed title.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.Internal;
using UtilityWeb;
using GaltaVia;


public partial class X9MasterPage : System.Web.UI.MasterPage
{
    public string PageTitle
    {
        get
        {
            return (string)ViewState["PageTitle"] ?? string.Empty;
        }
        // The setter updates ViewState, the label and the browser title together; on a first
        // request, the master's Page_Load runs after the content page's and replaces the browser
        // title with a prefixed one.
        set
        {
            ViewState["PageTitle"] = value;
            lblPageTitle.Text = value;
            Page.Title = value;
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

    public string WebSiteLogo
    {
        get 
        {
            if (ConfigurationManager.AppSettings["WebSiteLogo"] == null)
            {
                return System.Web.VirtualPathUtility.ToAbsolute(Globals.SystemLogoUrl);
            }
            else
            {
                return System.Web.VirtualPathUtility.ToAbsolute(ConfigurationManager.AppSettings["WebSiteLogo"]);
            }
        }
        set {ConfigurationManager.AppSettings["WebSiteLogo"]=value;}
    }

    public string CreatedBy
    {
        get { return "X9 Image Clearing created by:"; }
    }
    public string Creator
    {
        get { return "Sample Vendor, Inc"; }
    }
    public string CreatorURL
    {
        get { return "www.vendor.example"; }
    }


    public int LoggedInUserID
    {
        // Returns 0 until a value has been stored.
        get { return (int)(ViewState["LoggedInUserID"] ?? 0); }
        set { ViewState["LoggedInUserID"] = value;}
    }
    
    private Functions util = new Functions();


    public bool ShowMenu
    {
        get
        {
            // With no flag in the session, the unboxing cast throws, and the catch reads
            // ShowPublicMenu, treating only a case-insensitive yes as true, then caches the result
            // in the session.
            try
            {
                return (bool)(Session["ShowPublicMenu"]);
            }
            catch
            {
                bool b = ConfigurationManager.AppSettings["ShowPublicMenu"].ToLower().Equals("yes");
                Session.Remove("ShowPublicMenu");
                Session.Add("ShowPublicMenu", b);
                return b;

            }
        }
        set { Session["ShowPublicMenu"] = value; } 
    }

    public void PostMessageList(string[] MessageList)
    {
        foreach (string s in MessageList)
        {
            PostMessage(s);
        }

    }
    
    public void PostMessage(string Message)
    {
        TableRow tr=new TableRow();
        TableCell tc = new TableCell();
        // The bold header row is added only to an empty table, so two messages give three rows:
        // the header, then one list item per message.
        if (tblMessage.Rows.Count == 0)
        {
            tc.Text = "Messages:";
            tc.Font.Bold = true;
            tr.Cells.Add(tc);
            tblMessage.Rows.Add(tr);
            tr = new TableRow();
            tc = new TableCell();
        }
        tc.Text = string.Format("<li>{0}</li>", Message);
        tr.Cells.Add(tc);
        tblMessage.Rows.Add(tr);
        tblMessage.Visible = true;
        ResetScrollPosition();
    }
    
    public void ResetScrollPosition()
    {
        ScriptManager SM = ScriptManager.GetCurrent(Page);
        // The script is registered only for full postbacks or for pages without a ScriptManager.
        if (SM == null || !SM.IsInAsyncPostBack)
        {
            Page.ClientScript.RegisterStartupScript(
                this.GetType(), "ResetScrollPosition", "ResetAspNetScrollPosition();", true);
        }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        pnlLogoutInfo.Visible = false;
        
        if (Request.Browser.Browser != "IE" || !Request.Browser.Version.Contains("8."))
        {
            // remove the IE 8 style
            string ie8StylePath = string.Format("~/App_Themes/{0}/02-master-IE8.css", Page.Theme);
            var ie8StyleLinks =
                from link in Page.Header.Controls.OfType<HtmlLink>()
                where link.Href.StartsWith(ie8StylePath)
                select link;
            // ToList gathers the matches first so that removing links does not alter
            // Header.Controls while it is still being enumerated.
            ie8StyleLinks.ToList().ForEach(l => Page.Header.Controls.Remove(l));
        }
        
        if (!Page.IsPostBack)
        {
            string sMenuDirection = ConfigurationManager.AppSettings["MenuDirection"];
            if (sMenuDirection == "Vertical")
            {
                pnlHorizontalMenu.Visible = false;
                pnlVerticalMenu.Visible = true;
                // Vertical layout spans one column; any other MenuDirection value, including none,
                // uses the horizontal menu spanning two.
                Td1.ColSpan = 1;
            }
            else
            {
                pnlHorizontalMenu.Visible = true;
                pnlVerticalMenu.Visible = false;
                Td1.ColSpan = 2;
            }
            
            lblPageTitle.Text = PageTitle;
            Page.Title = "X9 Image Clearing: " + PageTitle;
        }

    }
    
    private string MenuLink(string Prefix, string PageName, string PageURL, bool Popup)
    {
        // For example, with an empty Prefix, PageURL ~/Help.aspx in an application at /app becomes
        // window.open('/app/Help.aspx','','').
        if (Popup)
        {
            PageURL = Page.ResolveUrl(PageURL);
        }
        string s = Popup
            ? string.Format("<a href=\"javascript:window.open('{0}{1}','','')\">{2}</a>", Prefix, PageURL, PageName)
            : string.Format("<a href='{0}{1}'>{2}</a>", Prefix, PageURL, PageName);
        return s;
    }
}
