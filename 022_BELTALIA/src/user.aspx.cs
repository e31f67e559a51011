/*
 * Lets the signed-in user check whether they belong to a role. On the first request it shows the
 * user's name and fills a radio list with three group names read from app settings, selecting the
 * first and copying its value into the text box. The selection-change handler copies the chosen
 * value into the same text box, which can also be edited by hand. The button checks the trimmed
 * text against Page.User.IsInRole and writes TRUE, FALSE or the exception details to the results
 * label.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Security.Principal;
using System.Web.UI.Adapters;

public class AMP_RoleTest : AuthorizedPageBase
{
    protected Label lblCurrentUser;
    protected RadioButtonList RadioButtonList1;
    protected TextBox TextBox1;
    protected Button btnCheck;
    protected Label lblResults;
    protected HtmlForm form1;
    /// <summary>
    /// Assigned only on the first request; each postback gets a new page instance, and only the
    /// first-load code reads it.
    /// </summary>
    private IPrincipal SystemUser;
    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            // On postbacks the list items and selection come back from view state, so rebuilding
            // them would discard the user's choice.
            if (!Page.IsPostBack)
            {
                SystemUser = System.Web.HttpContext.Current.User;
                lblCurrentUser.Text = string.Format("{0} ({1})", SystemUser.Identity.Name, Page.User.Identity.Name);
                // setup radio buttonlist based on the 3 settings : user, supervisor and admin
                RadioButtonList1.Items.Clear();
                // With the setting "Staff", the item shows "Staff (UserGroup)" and its value is
                // "Staff". A missing key makes Get return null, so ToString throws and the catch
                // wraps it.
                RadioButtonList1.Items.Add(new ListItem(string.Format("{0} ({1})", ConfigurationManager.AppSettings.Get("UserGroup").ToString(), "UserGroup"), ConfigurationManager.AppSettings.Get("UserGroup").ToString()));
                RadioButtonList1.Items.Add(new ListItem(string.Format("{0} ({1})", ConfigurationManager.AppSettings.Get("SuperUserGroup").ToString(), "SuperUserGroup"), ConfigurationManager.AppSettings.Get("SuperUserGroup").ToString()));
                RadioButtonList1.Items.Add(new ListItem(string.Format("{0} ({1})", ConfigurationManager.AppSettings.Get("AdminGroup").ToString(), "AdminGroup"), ConfigurationManager.AppSettings.Get("AdminGroup").ToString()));
                RadioButtonList1.Items[0].Selected = true;
                TextBox1.Text = RadioButtonList1.SelectedValue;
            }
        }
        catch (Exception ex)
        {
            throw new Exception("Error loading page for AMP role test", ex);
        }
    }
    protected void RadioButtonList1_SelectedIndexChanged(object sender, EventArgs e)
    {
        TextBox1.Text = RadioButtonList1.SelectedValue;

    }
    protected void btnCheck_Click(object sender, EventArgs e)
    {
        string strRole = TextBox1.Text.Trim();
        string strMessage = "";
        try
        {
            // Name and role are HTML-encoded because the label renders its text as markup, which
            // the <br/> relies on.
            strMessage = string.Format("Checking if user '{0}' is in role '{1}' :<br/>Result: ", HttpUtility.HtmlEncode(Page.User.Identity.Name), HttpUtility.HtmlEncode(strRole));
            if (Page.User.IsInRole(strRole))
            {
                strMessage += " TRUE!";
            }
            else
            {
                strMessage += " FALSE!";
            }
        }
        catch (Exception ex)
        {
            strMessage += "<br />" + HttpUtility.HtmlEncode(ex.GetType().ToString()) + "<br/>" + HttpUtility.HtmlEncode(ex.Message);
            if (ex.InnerException != null)
            {
                strMessage += "<br />" + HttpUtility.HtmlEncode(ex.InnerException.Message);
            }
        }
        finally
        {
            // Runs on success and failure alike, so the label always shows the outcome or the
            // error text.
            lblResults.Text = strMessage;
        }
    }
}
