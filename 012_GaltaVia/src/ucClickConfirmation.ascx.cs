/*
 * Adds a client-side confirmation prompt in front of a sibling Button or LinkButton named by
 * TargetControlID. The script that defines onClickConfirm is included at load. At pre-render the
 * call is prepended to the target's OnClientClick, unless the control is disabled, has no target
 * ID, or the target cannot be found.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public class ucClickConfirmation : System.Web.UI.UserControl
{
    #region Public Properties

    [IDReferenceProperty()]
    [DefaultValue("")]
    [Category("Behavior")]
    public string TargetControlID
    {
        get { return ViewState["TargetControlID"] == null ? "" : (string)ViewState["TargetControlID"]; }
        set { ViewState["TargetControlID"] = value; }
    }

    public string Message
    {
        get { return ViewState["Message"] == null ? "" : (string)ViewState["Message"]; }
        set { ViewState["Message"] = value; }
    }

    public bool Enabled
    {
        get { return ViewState["Enabled"] == null ? true : (bool)ViewState["Enabled"]; }
        set { ViewState["Enabled"] = value; }
    }

    #endregion

    #region Events

    protected override void OnLoad(EventArgs e)
    {
        base.OnLoad(e);

        Page.ClientScript.RegisterClientScriptInclude("ClickConfirmation.js", VirtualPathUtility.ToAbsolute("~/js/ClickConfirmation.js"));
    }

    protected override void OnPreRender(EventArgs e)
    {
        base.OnPreRender(e);

        if (!Enabled)
            return;
        if (String.IsNullOrWhiteSpace(TargetControlID))
            return;

        // Resolved through Parent, so the ID must be findable from this control's parent
        // container; if the lookup fails, nothing is attached.
        Control target = Parent.FindControl(TargetControlID);
        if (target == null)
            return;

        // Double quotes in Message are escaped so the text stays inside the JavaScript string
        // literal. When the prompt returns false, the emitted code returns false, which cancels
        // the click and its postback.
        string onClickConfirm = String.Format("if (!onClickConfirm(\"{0}\", \"{1}\")) {{ return false; }} ", target.ClientID, Message.Replace("\"", "\\\""));

        Button btn = target as Button;
        // OnClientClick is kept across postbacks, so the Contains check stops the prompt from
        // being prepended again on every pre-render.
        if (btn != null && btn.OnClientClick != null && !btn.OnClientClick.Contains("onClickConfirm"))
            btn.OnClientClick = onClickConfirm + btn.OnClientClick;

        LinkButton linkButton = target as LinkButton;
        if (linkButton != null && linkButton.OnClientClick != null && !linkButton.OnClientClick.Contains("onClickConfirm"))
            linkButton.OnClientClick = onClickConfirm + linkButton.OnClientClick;
    }

    #endregion
}
