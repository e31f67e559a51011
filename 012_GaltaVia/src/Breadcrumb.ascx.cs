/*
 * Builds a breadcrumb trail of day, file, cash letter, bundle and item links and reports clicks on
 * those links to the hosting page through an event. Setup shows a panel for each level present in
 * the BreadCrumb, stores that level's ID in the link's CommandArgument, and disables the deepest
 * link shown so the current level can't be clicked. Navigate_Click reads the clicked link's
 * CommandName and CommandArgument back and raises NotifyParentHandler with a matching
 * BrowseAction.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Diagnostics;    // Debug.Print
using System.Text.RegularExpressions;    // Regex
using GaltaVia;

public partial class UserControls_ucBreadCrumb : System.Web.UI.UserControl
{
    public delegate void BrowseEventHandler(object sender, BrowseEventArgs BEA);
    /// <summary>
    /// Subscribers receive the action, ID and link text; if no handler is attached, NotifyParent
    /// raises nothing.
    /// </summary>
    public event BrowseEventHandler NotifyParentHandler;

    #region Private methods

    // tell the caller who was selected
    private void NotifyParent(BrowseEventArgs.BrowseAction Action, int ItemID, string ItemName)
    {
        if (NotifyParentHandler != null)
        {
            BrowseEventArgs BEA = new BrowseEventArgs(Action, ItemID, ItemName);
            NotifyParentHandler(this, BEA);
        }
    }

    #endregion

    #region Asp methods
    protected void Page_Load(object sender, EventArgs e)
    {
    }
    #endregion

    #region Public methods

    public void Setup(BreadCrumb crumb)
    {
        if (crumb.Day != null)
        {
            // The short date string is both the stored argument and the text ShowDayLink displays.
            hylBCDay.CommandArgument = crumb.Day.Value.ToShortDateString();
            ShowDayLink(hylBCDay.CommandArgument);
        }
        else
            pnlDay.Visible = false;

        // The file level needs both a name and a positive ID, so a FileID of 0 hides the file link
        // even when a name is given.
        if (crumb.FileName != null && crumb.FileID > 0 )
        {
            hylBCFile.CommandArgument = crumb.FileID.ToString();
            ShowFileLink(crumb.FileName);
        }
        else
        {
            pnlFile.Visible = false;
        }

        if (crumb.CashLetterName != null)
        {
            hylBCCashLetter.CommandArgument = crumb.CashLetterID.ToString();
            ShowCashLetterLink(crumb.CashLetterName);
        }
        else
            pnlCashLetter.Visible = false;
        if (crumb.BundleName != null)
        {
            hylBCBundle.CommandArgument = crumb.BundleID.ToString();
            ShowBundleLink(crumb.BundleName);
        }
        else
            pnlBundle.Visible = false;
        if (crumb.ItemName != null)
        {
            hylBCItem.CommandArgument = crumb.ItemID.ToString();
            ShowItemLink(crumb.ItemName);
        }
        else
            pnlItem.Visible = false;

        // links up wards are all enabled by default.   If the user visited me,
        // and is currently viewing parts of me, I want to enable/disable the
        // correct links.
        hylBCFile.Attributes.Remove("onclick");
        // These resets undo a disable left on the link by an earlier Setup call, since the block
        // below disables only one link per call.
        hylBCFile.CssClass = "EnabledLinkButton";

        hylBCCashLetter.Attributes.Remove("onclick");
        hylBCCashLetter.CssClass = "EnabledLinkButton";

        hylBCBundle.Attributes.Remove("onclick");
        hylBCBundle.CssClass = "EnabledLinkButton";

        // fix the most up-wards displayed link i.e. with the item having priority over the
        // bundle.
        if (pnlItem.Visible)
        {
            // The item wins when present but its panel is hidden just after, so with a bundle and
            // an item the bundle link stays clickable and the current item is simply not shown.
            hylBCItem.Attributes["onclick"] = "return false;";
            hylBCItem.CssClass = "DisabledLinkButton";
        }
        else if (pnlBundle.Visible)
        {
            hylBCBundle.Attributes["onclick"] = "return false;";
            hylBCBundle.CssClass = "DisabledLinkButton";
        }
        else if (pnlCashLetter.Visible)
        {
            hylBCCashLetter.Attributes["onclick"] = "return false;";
            hylBCCashLetter.CssClass = "DisabledLinkButton";
        }
        else
        {
            // Reached when neither cash letter, bundle nor item is visible, and it disables the
            // file link even when the file panel is hidden.
            hylBCFile.Attributes["onclick"] = "return false;";
            hylBCFile.CssClass = "DisabledLinkButton";
        }

        // the item link is never shown
        pnlItem.Visible = false;

    }



    protected void ShowDayLink(string day)
    {
        pnlDay.Visible = true;
        hylBCDay.Text = day;
    }

    protected void ShowFileLink(string FileName)
    {
        pnlFile.Visible = true;
        hylBCFile.Text = FileName;
    }

    protected void ShowCashLetterLink(string CashLetterName)
    {
        pnlCashLetter.Visible = true;
        hylBCCashLetter.Text = CashLetterName;
    }

    protected void ShowBundleLink(string BundleName)
    {
        pnlBundle.Visible = true;
        hylBCBundle.Text = BundleName;
    }

    protected void ShowItemLink(string ItemName)
    {
        pnlItem.Visible = true;
        hylBCItem.Text = ItemName;
    }
 
    #endregion  // public methods

    #region Events now passed back to the Parent

    // tell the parent which link was clicked
    protected void Navigate_Click(object sender, EventArgs e)
    {
        LinkButton hyl = (LinkButton)sender;

        // A CommandName matching no case raises nothing.
        switch (hyl.CommandName)
        {
            case "NavToSource":
                // The argument is the ID string written by Setup; Convert.ToInt32 throws if that
                // text is not an integer.
                NotifyParent(BrowseEventArgs.BrowseAction.SelectShow, Convert.ToInt32(hyl.CommandArgument), hyl.Text);
                break;
            case "NavToFile":
                NotifyParent(BrowseEventArgs.BrowseAction.SetCurrentFileID, Convert.ToInt32(hyl.CommandArgument), hyl.Text);
                break;
            case "NavToCashLetter":
                NotifyParent(BrowseEventArgs.BrowseAction.SelectCashLetter, Convert.ToInt32(hyl.CommandArgument), hyl.Text);
                break;
            case "NavToBundle":
                NotifyParent(BrowseEventArgs.BrowseAction.SelectBundle, Convert.ToInt32(hyl.CommandArgument), hyl.Text);
                break;
        }
    }

    #endregion
}
