/*
 * Lets the signed-in user test whether they belong to a role. On first load it shows the user name
 * from both HttpContext.Current.User and the page's User. It also fills the radio list with three
 * group names read from the appSettings keys UserGroup, SuperUserGroup and AdminGroup, and copies
 * the first one into the text box. Picking a radio item copies its value into the text box. The
 * check button tests whatever the text box holds, so a typed role name works too, and writes the
 * result or the exception details into the results label.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;

public partial class AMP_RoleTest : AuthorizedPageBase
{
    /// <summary>
    /// Set only on the first request; a new page instance is built for each request, so this field
    /// is null during postbacks.
    /// </summary>
    System.Security.Principal.IPrincipal SystemUser;

    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            if (!Page.IsPostBack)
            {
                SystemUser = System.Web.HttpContext.Current.User;
                lblCurrentUser.Text = string.Format("{0} ({1})", SystemUser.Identity.Name, User.Identity.Name);
                RadioButtonList1.Items.Clear();
                // Each item shows "value (key)" and carries the raw value; a missing key makes Get
                // return null, and the ToString call then throws, which is wrapped below.
                RadioButtonList1.Items.Add(new System.Web.UI.WebControls.ListItem(String.Format("{0} ({1})", ConfigurationManager.AppSettings.Get("UserGroup").ToString(), "UserGroup"), ConfigurationManager.AppSettings.Get("UserGroup")));
                RadioButtonList1.Items.Add(new System.Web.UI.WebControls.ListItem(String.Format("{0} ({1})", ConfigurationManager.AppSettings.Get("SuperUserGroup").ToString(), "SuperUserGroup"), ConfigurationManager.AppSettings.Get("SuperUserGroup")));
                RadioButtonList1.Items.Add(new System.Web.UI.WebControls.ListItem(String.Format("{0} ({1})", ConfigurationManager.AppSettings.Get("AdminGroup").ToString(), "AdminGroup"), ConfigurationManager.AppSettings.Get("AdminGroup")));
                // Selecting the first item gives SelectedValue a value to copy into the text box
                // before any user choice.
                RadioButtonList1.Items[0].Selected = true;
                TextBox1.Text = RadioButtonList1.SelectedValue.ToString();
            }
        }
        catch (Exception ex)
        {
            throw new Exception("Error loading page for AMP role test", ex);
        }
    }

    protected void RadioButtonList1_SelectedIndexChanged(object sender, EventArgs e)
    {
        TextBox1.Text = RadioButtonList1.SelectedValue.ToString();
    }

    protected void btnCheck_Click(object sender, EventArgs e)
    {
        string role = TextBox1.Text.Trim();
        string result = "";
        try
        {
            result = string.Format("Checking if user '{0}' is in role '{1}' :<br/>Result: ", User.Identity.Name, role);
          
            if (User.IsInRole(role))
                result += " TRUE!";
            else
                result += " FALSE!";
        }
        catch (Exception ex)
        {
            // Error details are appended after whatever prefix was already built, so the user and
            // role stay visible above the error.
            result = result + "<br />" + ex.GetType().ToString() + "<br/>" + ex.Message;
            if (ex.InnerException != null)
            {
                result = result + "<br />" + ex.InnerException.Message;
            }
        }
        finally
        {
            // Runs on success and failure alike, so the label always shows the latest attempt.
            lblResults.Text = result;
        }
    }
}
