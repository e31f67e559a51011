/*
 * Landing page after sign-in. It logs the attempt and shows a not-authorized panel to anyone
 * Globals.IsUser rejects. Otherwise it logs the user's role, deletes stale temp files and
 * redirects to the home browse page. A helper creates the standard roles and an Admin account when
 * they are missing.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Configuration;
using System.Web.Security;
using System.IO;
using MelsaRia.X9SQL;
using GaltaVia;

public class _Default : System.Web.UI.Page
{
    protected Panel pnlLogin;
    protected System.Web.UI.HtmlControls.HtmlForm form1;
    protected Login Login1;
    protected Panel pnlNotAuthorized;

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

    public string OrganizationName
    {
        get
        {
            string org = ConfigurationManager.AppSettings["CompanyName"];
            if (org == null)
            {
                // With no CompanyName setting, the fallback name depends on
                // X9Settings.ReturnDepositMode.
                org = X9Settings.ReturnDepositMode ? "X9 Image Clearing" : "X9 Returns";
            }
            return org;
        }
    }

    // Create the Admin user if needed 
    protected void VerifyAdminExists()
    {
        string[] allRoles = Roles.GetAllRoles();
        // Both application names are set before the role and user checks, so the checks and
        // creations below run against "X9Returns".
        Membership.ApplicationName = "X9Returns";
        Roles.ApplicationName = "X9Returns";
        if (!Roles.RoleExists("Administrator"))
        {
            Roles.CreateRole("Administrator");
        }
        if (!Roles.RoleExists("SuperUser"))
        {
            Roles.CreateRole("SuperUser");
        }
        if (!Roles.RoleExists("User"))
        {
            Roles.CreateRole("User");
        }
        MembershipUser AdminUser = Membership.GetUser("Admin");
        // The Admin user is created and given the Administrator and User roles only when no user
        // of that name exists.
        if (AdminUser == null)
        {
            AdminUser = Membership.CreateUser("Admin", "Admin");

            string[] arUsers = { "Admin" };

            string[] arRoles = { "Administrator", "User" };

            Roles.AddUsersToRoles(arUsers, arRoles);
        }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        DBLogger dbl = new DBLogger("User Login");

        UserInfo pUser = Globals.CurrentUser;
        Globals.LogClear();
        dbl.UserID = pUser.UserID;
        if(!Globals.IsUser())
        {
            pnlLogin.Visible = false;
            pnlNotAuthorized.Visible = true;
            dbl.LogErrorMessage(string.Format("{0} login failed", pUser.UserName));
            return;
        }
        UserRole pUserRole = Globals.CurrentUserRole;
        dbl.LogInformationMessage(string.Format("{0} logged in. {1}. ", pUser.UserName, pUserRole.MemberGroupText));
        ClearTempDir();
        // Response.Redirect with one argument ends the response, so nothing later in the page
        // lifecycle runs for this request.
        Response.Redirect("~/BELTALIA/X9BrowseDocument.aspx?M=Home");
    }

    protected string ClearTempDir()
    {
        try
        {
            string tempDir = ConfigurationManager.AppSettings["TempDirLogical"];
            string tempDirPhysical = Globals.GetTempDirPhysical(Server);
            string[] filesTemp = System.IO.Directory.GetFileSystemEntries(tempDirPhysical);
            DateTime d = DateTime.Now;
            foreach (string f in filesTemp)
            {
                // An entry is deleted when it was last accessed more than 30 minutes ago. Example:
                // last accessed 10:00 and checked at 10:31 gives 10:30 < 10:31, so it is deleted.
                if (File.GetLastAccessTime(f).AddMinutes(30) < d)
                {
                    File.Delete(f);
                }
            }
        }
        catch (Exception ex)
        {
            // The first failure stops the sweep, and its message is returned instead of thrown. An
            // empty string means success.
            return ex.Message;
        }
        return string.Empty;
    }

    protected void Login1_LoggedIn(Object sender, EventArgs e)
    {
        UserRole pUserRole = Globals.CurrentUserRole;
    }
}
