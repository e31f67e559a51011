/*
 * Shows how many characters remain in a text box found by ID in the same naming container, and
 * limits that box to MaxCharacters. Page_Load registers the client script file. At prerender the
 * server writes the starting count. When the control is visible, it also registers a startup
 * script that calls the file's update function every 100 milliseconds with the box, panel and
 * count client IDs.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class ucTextBoxCharacterCountdown : System.Web.UI.UserControl
{
    // required to be set by the hosting webpage
    public string TargetControl
    {
        get { return (string)this.ViewState["TargetControl"]; }
        set { this.ViewState["TargetControl"] = value; }
    }
    public int MaxCharacters
    {
        get
        {
            // An unset limit reads as 0, and that 0 then becomes the box's MaxLength.
            if (this.ViewState["MaxCharacters"] == null) return 0;
            return (int)this.ViewState["MaxCharacters"];
        }
        set { this.ViewState["MaxCharacters"] = value; }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        this.Page.ClientScript.RegisterClientScriptInclude("TextBoxCharacterCountdown.js", VirtualPathUtility.ToAbsolute("~/js/TextBoxCharacterCountdown.js"));
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);

        TextBox TextBoxControlToCount = this.NamingContainer.FindControl(this.TargetControl) as TextBox;

        // With no matching box the full limit is shown; for example, a limit of 200 with 45
        // characters typed gives 155.
        int remaining = (TextBoxControlToCount != null) ? this.MaxCharacters - TextBoxControlToCount.Text.Length : this.MaxCharacters;
        this.ltlInformationNoteCharactersRemaining.InnerText = remaining.ToString();

        if (TextBoxControlToCount != null)
        {
            TextBoxControlToCount.MaxLength = this.MaxCharacters;

            if (this.Visible)
            {
                // The doubled braces come out of string.Format as literal braces around the
                // function body.
                string script = "setInterval(function () {{ textBoxCharacterCountdown_updateCharactersRemaining('{0}', '{1}', '{2}', {3}); }}, 100);";
                script = string.Format(script, TextBoxControlToCount.ClientID, this.pnlInformationNoteCharacters.ClientID, this.ltlInformationNoteCharactersRemaining.ClientID, this.MaxCharacters);

                ScriptManager.RegisterStartupScript(
                    this,
                    this.GetType(),
                    this.ClientID + "_js",
                    script,
                    true);
            }
        }

    }
}
