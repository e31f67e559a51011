/*
 * Shows a breadcrumb trail of file, cash letter, bundle and item links, and turns a click on one
 * into a BrowseEventArgs raised to the parent through NotifyParentHandler. Setup fills each level
 * from a BreadCrumb, hides levels whose name is null, re-enables the links and then disables the
 * deepest visible one. Navigate_Click maps each link's CommandName to the browse action that lists
 * the level below it, passing the ID stored in CommandArgument and the link's text.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using GaltaVia;

public partial class UserControls_ucBreadCrumb : System.Web.UI.UserControl
{
    public delegate void BrowseEventHandler(object sender, BrowseEventArgs BEA);
    public event BrowseEventHandler NotifyParentHandler;

    /// <summary>
    /// With no subscriber the click is dropped silently; the action, ID and name are wrapped in one
    /// BrowseEventArgs per raise.
    /// </summary>
    private void NotifyParent(BrowseEventArgs.BrowseAction Action, int ItemID, string ItemName)
    {
        // If someone has subscribed to the event, raise it
        if (NotifyParentHandler != null)
        {
            var BEA = new BrowseEventArgs(Action, ItemID, ItemName);
            NotifyParentHandler(this, BEA);
        }
    }

    protected void Page_Load(object sender, EventArgs e)
    {
    }

    /// <summary>
    /// Each call recomputes every panel and link state from the given crumb, so calling it again
    /// fully replaces the trail.
    /// </summary>
    public void Setup(BreadCrumb crumb)
    {
        if (crumb.FileName != null)
        {
            // The ID travels as text in CommandArgument and is turned back into an int by
            // Navigate_Click with Convert.ToInt32.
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
        {
            pnlCashLetter.Visible = false;
        }

        if (crumb.BundleName != null)
        {
            hylBCBundle.CommandArgument = crumb.BundleID.ToString();
            ShowBundleLink(crumb.BundleName);
        }
        else
        {
            pnlBundle.Visible = false;
        }

        if (crumb.ItemName != null)
        {
            hylBCItem.CommandArgument = crumb.ItemID.ToString();
            ShowItemLink(crumb.ItemName);
        }
        else
        {
            pnlItem.Visible = false;
        }

        // Enable all links
        hylBCFile.Attributes.Remove("onclick");
        // The item link is not re-enabled here; it only ever receives the disabled state below.
        hylBCFile.CssClass = "EnabledLinkButton";
        hylBCCashLetter.Attributes.Remove("onclick");
        hylBCCashLetter.CssClass = "EnabledLinkButton";
        hylBCBundle.Attributes.Remove("onclick");
        hylBCBundle.CssClass = "EnabledLinkButton";

        // Disable the most detailed link
        if (pnlItem.Visible)
        {
            // Returning false from onclick stops the postback, so the current level cannot be
            // clicked. Example: a crumb with file, cash letter and bundle names but a null item
            // name hides the item panel, disables the bundle link and leaves the file and cash
            // letter links active.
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
            // Also reached when only the file level, or no level at all, is visible.
            hylBCFile.Attributes["onclick"] = "return false;";
            hylBCFile.CssClass = "DisabledLinkButton";
        }

        // Hidden after it has decided which link to disable, so the item name only affects that
        // choice and is not shown.
        pnlItem.Visible = false;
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

    /// <summary>
    /// Example: clicking the cash letter link (NavToCashLetter) asks the parent for ShowBundles
    /// with that cash letter's ID. An unknown CommandName does nothing, and a non-numeric
    /// CommandArgument makes Convert.ToInt32 throw.
    /// </summary>
    protected void Navigate_Click(object sender, EventArgs e)
    {
        LinkButton hyl = (LinkButton)sender;
        switch (hyl.CommandName)
        {
            case "NavToFile":
                NotifyParent(BrowseEventArgs.BrowseAction.ShowCashLetters, Convert.ToInt32(hyl.CommandArgument), hyl.Text);
                break;
            case "NavToCashLetter":
                NotifyParent(BrowseEventArgs.BrowseAction.ShowBundles, Convert.ToInt32(hyl.CommandArgument), hyl.Text);
                break;
            case "NavToBundle":
                NotifyParent(BrowseEventArgs.BrowseAction.ShowItems, Convert.ToInt32(hyl.CommandArgument), hyl.Text);
                break;
            case "NavToSource":
                NotifyParent(BrowseEventArgs.BrowseAction.ShowFiles, Convert.ToInt32(hyl.CommandArgument), hyl.Text);
                break;
            default:
                break;
        }
    }
}
