/*
 * Shared base for browse user controls: it fills per-category count cells in a nested repeater and
 * turns clicks on those counts into NotifyParentHandler events. Derived classes supply
 * BrowseLevel, which is stamped onto every event. The count written into the link text at bind
 * time is parsed back when the link is clicked.
 */
using System.Linq;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;
using GaltaVia;

public abstract class BrowseBaseControl : System.Web.UI.UserControl
{
    protected abstract BrowseEventArgs.BrowseLevel BrowseLevel { get; }

    /// <summary>
    /// Event is called when a user request a category to browse further.
    /// </summary>
    public event BrowseEventHandler NotifyParentHandler;

    /// <summary>
    /// Notifies the parent control that destination is requested.
    /// </summary>
    protected void NotifyParent(BrowseEventArgs.BrowseAction action, long recordId, string recordName, int itemCount)
    {
        // With no subscribers nothing is raised. This overload sends item index 0 and leaves
        // ActionContext unset.
        if (this.NotifyParentHandler != null)
        {
            var evtArgs = new BrowseEventArgs(action, recordId, recordName, 0, this.BrowseLevel);
            evtArgs.Level = this.BrowseLevel;
            evtArgs.ElementCount = itemCount;
            this.NotifyParentHandler(this, evtArgs);
        }
    }

    /// <summary>
    /// Notifies the parent control that destination is requested.
    /// </summary>
    protected void NotifyParent(BrowseEventArgs.BrowseAction action, long recordId, string recordName, int itemCount, int itemIndex, int actionContext)
    {
        if (this.NotifyParentHandler != null)
        {
            var evtArgs = new BrowseEventArgs(action, recordId, recordName, itemIndex, this.BrowseLevel);
            evtArgs.ActionContext = actionContext;
            evtArgs.Level = this.BrowseLevel;
            evtArgs.ElementCount = itemCount;
            this.NotifyParentHandler(this, evtArgs);
        }
    }

    protected virtual void OnBindItemCategoryTotal(object sender, System.Web.UI.WebControls.RepeaterItemEventArgs e)
    {
        if (e.Item.DataItem == null)
        {
            return;
        }

        var itemCategory = (ItemCategory)e.Item.DataItem;
        // The category repeater sits inside an outer repeater. Parent.Parent climbs from this item
        // to the outer RepeaterItem, whose DataItem is the ItemSummary row.
        var itemSummary = (ItemSummary)((System.Web.UI.WebControls.RepeaterItem)e.Item.Parent.Parent).DataItem;

        var totalCountForCategory = 0;

        if (itemSummary.TotalItemCategories != null)
        {
            // The count stays 0 when the summary has no category totals or none for this category.
            // SingleOrDefault throws if two totals share an ItemCategoryID.
            var itemCountForCategory = itemSummary.TotalItemCategories.SingleOrDefault(c => c.ItemCategoryID == itemCategory.ItemCategoryID);
            if (itemCountForCategory != null)
            {
                totalCountForCategory = itemCountForCategory.TotalCount.GetValueOrDefault();
            }
        }

        var isBusinessUnitSupervisor = Globals.CurrentUserRole.IsSuperUser ||
                                       Globals.CurrentUserRole.IsReadOnlyUser ||
                                       Globals.CurrentUserRole.IsBusinessUnitUser(itemCategory.ItemCategoryID) ||
                                       Globals.CurrentUserRole.IsBusinessUnitSuperUser(itemCategory.ItemCategoryID);

        var hyperlink = (System.Web.UI.WebControls.LinkButton)e.Item.FindControl("hylItemCategory");
        hyperlink.Text = totalCountForCategory.ToString();
        // Exactly one of the link and the label is visible; the link shows only for a positive
        // count and a user with access to the category. Example: count 5 without access shows the
        // label "5", and count 0 shows the label "-".
        hyperlink.Visible = totalCountForCategory > 0 && isBusinessUnitSupervisor;

        var label = (System.Web.UI.WebControls.Label)e.Item.FindControl("lblItemCategory");
        label.Text = totalCountForCategory > 0 ? totalCountForCategory.ToString() : "-";
        label.Visible = totalCountForCategory == 0 || !isBusinessUnitSupervisor;
    }

    protected virtual void OnItemCategoryCommand(object source, System.Web.UI.WebControls.RepeaterCommandEventArgs e)
    {
        string cmd = e.CommandName;
        switch (cmd)
        {
            case ("ShowItemCategory"):
                {
                    var id = int.Parse(((System.Web.UI.WebControls.HiddenField)e.Item.FindControl("hdnRecordId")).Value);
                    var recordName = ((System.Web.UI.WebControls.HiddenField)e.Item.FindControl("hdnRecordName")).Value;
                    var index = int.Parse(e.CommandArgument.ToString());
                    // The count is read back from the link text set in OnBindItemCategoryTotal.
                    // The command argument becomes the action context, and the item index is
                    // passed as 0.
                    var itemCount = int.Parse(((System.Web.UI.WebControls.LinkButton)e.Item.FindControl("hylItemCategory")).Text);
                    this.NotifyParent(BrowseEventArgs.BrowseAction.ShowCustomCategory, id, recordName, itemCount, 0, index);
                    break;
                }
        }
    }
}
