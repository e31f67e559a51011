/*
 * Shows an item's images and MICR line inside a collapsible panel and exposes the MICR fields to
 * the hosting page. Each MICR property reads the edited value from the MICR line control once the
 * panel content has loaded, and otherwise falls back to the stored ItemDetail. DisplayImageAndMicr
 * saves the item, resets the panel and loads at once; OnLoadContent loads again from the same
 * stored item.
 */
using System;
using System.Web.UI;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

public partial class ucItemImageAndMicr : System.Web.UI.UserControl
{
	public string ValidationGroup
	{
		get { return ViewState["ValidationGroup"] as string; }
		set { ViewState["ValidationGroup"] = value; }
	}

	public string AuxOnUs
	{
		get
		{
			if (ucAjaxCollapsiblePanel.ContentLoaded && ucItemMicrLine != null)
				return ucItemMicrLine.AuxOnUs;
			else
				return ItemDetail.AuxOnUs;
		}
	}

	public string EPC
	{
		get
		{
			if(ucAjaxCollapsiblePanel.ContentLoaded && ucItemMicrLine != null)
				return ucItemMicrLine.EPC;
			else
				return ItemDetail.EPC;
		}
	}

	public string RoutingNum
	{
		get
		{
			if(ucAjaxCollapsiblePanel.ContentLoaded && ucItemMicrLine != null)
				return ucItemMicrLine.RoutingNum;
			else
				return ItemDetail.RoutingNum9;
		}
	}

	public string OnUs
	{
		get
		{
			if(ucAjaxCollapsiblePanel.ContentLoaded && ucItemMicrLine != null)
				return ucItemMicrLine.OnUs;
			else
				return ItemDetail.OnUs;
		}
	}

	public decimal? Amount
	{
		get
		{
			// Comes from the MICR control only for paper-captured items, the same case in which
			// the amount field is shown; otherwise the stored item amount is returned.
			if(ucAjaxCollapsiblePanel.ContentLoaded && ucItemMicrLine != null && ItemDetail.IsPaperCapture == true)
				return ucItemMicrLine.Amount;
			else
				return ItemDetail.ItemAmount;
		}
	}

	protected ItemDetail ItemDetail
	{
		// Kept in session under this control's ClientID, so separate instances on a page keep
		// separate items across postbacks.
		get { return Session[ClientID + "_ItemDetail"] as ItemDetail; }
		set { Session[ClientID + "_ItemDetail"] = value; }
	}

	protected bool IsMicrReadOnly
	{
		get
		{
			// Defaults to editable when nothing has been stored.
			if (ViewState["IsMicrReadOnly"] == null)
			{
				return false;
			}
			return (bool)(ViewState["IsMicrReadOnly"]);
		}
		set
		{
			ViewState["IsMicrReadOnly"] = value;
		}
	}

	public void Refresh()
	{
		ucAjaxCollapsiblePanel.ForceRefresh();
	}

	public void DisplayImageAndMicr(ItemDetail itemDetail, bool isMicrReadOnly)
	{
		ItemDetail = itemDetail;
		IsMicrReadOnly = isMicrReadOnly;

		ucAjaxCollapsiblePanel.ResetContent();
		ReloadImageAndMicr();
	}

	protected void ucAjaxCollapsiblePanel_OnLoadContent(object sender, EventArgs e)
	{
		ReloadImageAndMicr();
	}

	protected void ucItemImageView_OnControlErrorHandler(object sender, ControlErrorEventArgs e)
	{
		DBLogger Logger = new DBLogger("Item Detail");
		Logger.LogErrorMessage(e.Exception, e.Message);
		ucAjaxCollapsiblePanel.ShowError(e.Message);
	}

	private void ReloadImageAndMicr()
	{
		try
		{
			// Both checks throw into the catch below, so a missing item shows up as a logged panel
			// error rather than an exception on the page.
			if(ItemDetail == null)
				throw new Exception("Item detail is not set for loading the image and micr");
			if(ItemDetail.ItemIdentifier == null)
				throw new Exception("Item not set for loading the image and micr");

			if (ucItemImageView != null)
			{
				// Image
				ucItemImageView.DisplayImages(ItemDetail.ItemIdentifier.ForwardItemIDAsNeg1, ItemDetail.ItemIdentifier.ReturnItemIDAsNeg1, ItemDetail.ItemIdentifier.CreditItemIDAsNeg1);
			}

			if(ucItemMicrLine != null)
			{
				// Paper-captured items show EPC, OnUs and amount, and other items show the routing
				// number instead. IsPaperCapture is nullable, so null counts as not paper
				// captured.
				bool showRoutingNum = ItemDetail.IsPaperCapture != true;
				bool showEPCAndOnUs = ItemDetail.IsPaperCapture == true;
				bool showAmount = !showRoutingNum;
				// Micr Line
				ucItemMicrLine.DisplayMicrLine(ItemDetail, IsMicrReadOnly, showRoutingNum, showEPCAndOnUs, showAmount);
				ucItemMicrLine.DataBind();
			}

		}
		catch (Exception e)
		{
			string message = "Error loading item image and/or micr line.";
			DBLogger Logger = new DBLogger("Item Detail");
			Logger.LogErrorMessage(e, message);
			ucAjaxCollapsiblePanel.ShowError(message);
		}
	}

}
