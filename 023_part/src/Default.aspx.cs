/*
 * Serves as the login landing page: on each load it reads the current user from the shared
 * globals, writes a login audit entry through a DBLogger, and either shows the not-authorized
 * panel or prunes old temp files and redirects to the document browser. VerifyAdminExists
 * separately seeds three membership roles and an Admin account under a fixed application name, and
 * the two properties fall back to built-in values when their app settings are missing.
 */
using System;
using System.Configuration;
using System.IO;
using System.Web.UI;
using MelsaRia.X9SQL;
using System.Web.SessionState;


public partial class _Default : System.Web.UI.Page
{
    /// <summary>
    /// Resolves the logo to an absolute virtual path, using the system default logo when the
    /// WebSiteLogo key is absent.
    /// </summary>
    public string WebSiteLogo
    {
        get 
        {
            if (ConfigurationManager.AppSettings["WebSiteLogo"] == null)
            {
                return System.Web.VirtualPathUtility.ToAbsolute(GaltaVia.Globals.SystemLogoUrl);
            }
            else
            {
                return System.Web.VirtualPathUtility.ToAbsolute(ConfigurationManager.AppSettings["WebSiteLogo"]);
            }
        }
        set {ConfigurationManager.AppSettings["WebSiteLogo"]=value;}
    }
    public string OrganizationName
    {
        get
        {
            string sBankName = ConfigurationManager.AppSettings["CompanyName"];
            
            // Without a CompanyName setting, the fallback name is chosen by the X9Settings routing
            // flag.
            if (sBankName == null)
            {
                sBankName = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards
                                     ? "X9 Image Clearing"
                                     : "X9 Returns";
            }
          return sBankName;
        }
    }

    protected void VerifyAdminExists()
    {
        var l = System.Web.Security.Roles.GetAllRoles();
        // Both application names are set before the role checks and the user lookup below, so all
        // of them run against the same application.
        System.Web.Security.Membership.ApplicationName = "X9Returns";
        System.Web.Security.Roles.ApplicationName = "X9Returns";
        if (!System.Web.Security.Roles.RoleExists("Administrator"))
        {
            System.Web.Security.Roles.CreateRole("Administrator");
        }
        if (!System.Web.Security.Roles.RoleExists("SuperUser"))
        {
            System.Web.Security.Roles.CreateRole("SuperUser");
        }
        if (!System.Web.Security.Roles.RoleExists("User"))
        {
            System.Web.Security.Roles.CreateRole("User");
        }

        System.Web.Security.MembershipUser adminUser = System.Web.Security.Membership.GetUser("Admin");
        // The Admin account and its two role memberships are created only when no Admin user
        // exists; an existing Admin keeps its roles.
        if (adminUser == null)
        {
            adminUser = System.Web.Security.Membership.CreateUser("Admin", "Admin");
            string[] users = new[] { "Admin" };
            string[] rolenames = new[] { "Administrator", "User" };
            System.Web.Security.Roles.AddUsersToRoles(users, rolenames);
        }

    }
    protected void Page_Load(object sender, EventArgs e)
    {
        DBLogger dbl = new DBLogger("User Login");

        UserInfo user = GaltaVia.Globals.CurrentUser;
        GaltaVia.Globals.LogClear();
        dbl.UserID = user.UserID;
        
        // A user who fails the login check stays here, with the login panel hidden and the
        // not-authorized panel shown.
        if (!GaltaVia.Globals.IsLoginUser())
        {
            pnlLogin.Visible = false;
            pnlNotAuthorized.Visible = true;
            dbl.LogErrorMessage(string.Format("{0} login failed",user.UserName));
        }
        else
        {
            UserRole ur=GaltaVia.Globals.CurrentUserRole;
            dbl.LogInformationMessage(string.Format("{0} logged in. {1}. ", user.UserName, ur.MemberGroupText));
            // Cleanup has to run first because Response.Redirect ends the current response.
            ClearTempDir();
            Response.Redirect("~/AMP/X9BrowseDocument.aspx?M=Home");
        }
    }

    /// <summary>
    /// Returns an empty string on success or the exception message on failure; an exception on any
    /// entry ends the pass and leaves the later entries in place.
    /// </summary>
    protected string ClearTempDir()
    {
        try
        {
            string tempDirPhysical = GaltaVia.Globals.GetTempDirPhysical(Server);
            string[] files = System.IO.Directory.GetFileSystemEntries(tempDirPhysical);
            DateTime now = DateTime.Now;
            foreach (string f in files)
            {
                // For example, an entry last accessed at 10:00 is deleted at 10:31 but kept at
                // 10:29.
                if (File.GetLastAccessTime(f).AddMinutes(30) < now)
                {
                    System.IO.File.Delete(f);
                }
            }
        }
        catch (Exception ex)
        {
            return ex.Message;
        }
        return string.Empty;
    }
    protected void Login1_LoggedIn(object sender, EventArgs e)
    {
        UserRole currentUserRole = GaltaVia.Globals.CurrentUserRole;


    }
    }
