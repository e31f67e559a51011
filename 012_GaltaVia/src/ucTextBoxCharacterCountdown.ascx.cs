/*
 * Shows how many characters remain in a TextBox from the same naming container and keeps that
 * figure current in the browser. The settings live in view state and the script file is registered
 * on load. Prerender then sets the starting count and MaxLength before registering a startup
 * script that polls every 100 milliseconds.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public partial class ucTextBoxCharacterCountdown : UserControl
{
    public string TargetControl { get { return (string)ViewState["TargetControl"]; } set { ViewState["TargetControl"] = value; } }
    public int MaxCharacters { get { return ViewState["MaxCharacters"] == null ? 0 : (int)ViewState["MaxCharacters"]; } set { ViewState["MaxCharacters"] = value; } }

    protected void Page_Load(object sender, EventArgs e)
    {
        Page.ClientScript.RegisterClientScriptInclude("TextBoxCharacterCountdown.js", VirtualPathUtility.ToAbsolute("~/js/TextBoxCharacterCountdown.js"));
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);

        TextBox textBox = NamingContainer.FindControl(TargetControl) as TextBox;
        // For example, a limit of 200 with 150 characters typed shows 50; with no matching TextBox
        // the full limit is shown and nothing else is set.
        int charactersRemaining = (textBox == null) ? MaxCharacters : MaxCharacters - textBox.Text.Length;
        ltlInformationNoteCharactersRemaining.InnerText = charactersRemaining.ToString();

        if (textBox == null)
            return;

        textBox.MaxLength = MaxCharacters;

        if (Visible)
        {
            // Doubled braces are literal braces for string.Format; keying on ClientID gives each
            // instance its own script.
            string javascriptHelperFunctionCall = "setInterval(function () {{ textBoxCharacterCountdown_updateCharactersRemaining('{0}', '{1}', '{2}', {3}); }}, 100);";
            javascriptHelperFunctionCall = string.Format(javascriptHelperFunctionCall, textBox.ClientID, pnlInformationNoteCharacters.ClientID, ltlInformationNoteCharactersRemaining.ClientID, MaxCharacters);
            ScriptManager.RegisterStartupScript(this, GetType(), ClientID + "_js", javascriptHelperFunctionCall, true);
        }
    }
}
