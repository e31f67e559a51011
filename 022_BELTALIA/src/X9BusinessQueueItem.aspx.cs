/*
 * Shows the detail of one queue item. On first load it reads the item, return, credit, file, CLID,
 * bundle, category and sub-queue ids from the query string and passes them to the detail control.
 * A return address from the query string is kept in view state only if it leads back to this site,
 * and the back button releases the item before redirecting there. Errors raised by the detail
 * control are posted to the master page's message area.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

public class X9BusinessQueueItem : AuthorizedPageBase, System.Web.SessionState.IRequiresSessionState {

	protected ucBusinessQueueItem itemDetailControl;

	#region Properties

	protected string ReturnUrl {
		get {
			return (String)ViewState["ReturnUrl"];
		}
		set {
			ViewState["ReturnUrl"] = value;
		}
	}

	#endregion

	#region Events

	protected override void OnLoad(EventArgs e) {
		base.OnLoad(e);

		if (!Page.IsPostBack) {
			X9MasterPage masterPage = Master as X9MasterPage;
			if (masterPage != null) {
				masterPage.PageTitle = "View Item Detail";
			}

			// Convert.ToInt64 turns a missing parameter (a null string) into 0, while a
			// non-numeric value throws FormatException.
			long itemID = Convert.ToInt64(Request.QueryString["ItemId"]);
			long returnItemID = Convert.ToInt64(Request.QueryString["ReturnItemId"]);
			long creditItemID = Convert.ToInt64(Request.QueryString["CreditItemId"]);
			// Unlike the ids above, these optional ids become null instead of 0 when the parameter
			// is absent or blank.
			long? fileID = string.IsNullOrWhiteSpace
				(Request.QueryString["FileId"]) ? (long?)null
				: Convert.ToInt64(Request.QueryString["FileId"]);
			long? clid = string.IsNullOrWhiteSpace(Request.QueryString["CLID"])
				? (long?)null : Convert.ToInt64(Request.QueryString["CLID"]);
			long? bundleID = string.IsNullOrWhiteSpace(Request.QueryString["BundleId"])
				? (long?)null : Convert.ToInt64(Request.QueryString["BundleId"]);
			string returnUrl = Request.QueryString["ReturnUrl"];
			// ReturnUrl stays null unless IsLocalUrl accepts the address.
			ReturnUrl = IsLocalUrl(returnUrl) ? returnUrl : null;
			if (!string.IsNullOrWhiteSpace(Request.QueryString["ReturnButtonText"])) {
				itemDetailControl.BackButtonText = Request.QueryString["ReturnButtonText"];
			}
			int itemCategoryID = Convert.ToInt32(Request.QueryString["ItemCategoryId"]);
			int? subQueueID = string.IsNullOrWhiteSpace(Request.QueryString["SubQueueId"]) ? (int?)null : Convert.ToInt32(Request.QueryString["SubQueueId"]);
			itemDetailControl.DisplayItem(itemID, returnItemID, creditItemID, fileID, clid, bundleID, itemCategoryID, subQueueID, false);
		} // End of if (!Page.IsPostBack)
	} // End of OnLoad()

	#endregion

	private bool IsLocalUrl(string url) {
		if (string.IsNullOrWhiteSpace(url)) {
			return false;
		}
		Uri uri;
		if (!Uri.TryCreate(url, UriKind.RelativeOrAbsolute, out uri)) {
			return false;
		}
		if (uri.IsAbsoluteUri) {
			return (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps)
				&& string.Equals(uri.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase);
		}
		// For a relative URL, a leading ~ is dropped first, then anything starting with //, /\ or
		// \ is rejected because browsers can read those as links to another host; "~/Queue.aspx"
		// passes, "//otherhost/page" does not.
		string path = url.Trim();
		if (path.StartsWith("~")) {
			path = path.Substring(1);
		}
		return !(path.StartsWith("//") || path.StartsWith("/\\") || path.StartsWith("\\"));
	}

	/// <summary>
	/// Handles the Click event of the btnBack control.
	/// </summary>
	/// <param name="sender">The source of the event.</param>
	/// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
	protected void btnBack_Click(object sender, EventArgs e) {
		try {
			// The item is released before leaving the page, so the redirect comes only after the
			// release call returns.
			itemDetailControl.ReleaseItem();
			Response.Redirect(ReturnUrl, false); // no thread abort: see X9ReturnDeposits.OnItemCategoryCommand
		} catch (System.Threading.ThreadAbortException) {
			// Catching an exception here so the web page doesn't complain.
		}
	} // End of btnBack_Click()

	protected void itemDetailControl_OnControlErrorHandler(object sender, ControlErrorEventArgs e) {
		X9MasterPage masterPage = Master as X9MasterPage;
		masterPage.PostMessage(e.Message);
	} // End of itemDetailControl_OnControlErrorHandler()

	///<summary>Strongly typed profile class.</summary>
	protected new System.Web.Profile.DefaultProfile Profile {
		get {
			return ((System.Web.Profile.DefaultProfile)(this.Context.Profile));
		}
	}

	///<summary>Strongly typed application class.</summary>
	protected new X9Web.global_asax ApplicationInstance {
		get {
			return ((X9Web.global_asax)(this.Context.ApplicationInstance));
		}
	}
} // End of class
