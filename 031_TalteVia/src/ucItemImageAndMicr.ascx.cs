/*
 * Shows a check item's images and its MICR line together in one collapsible panel, and lets the
 * parent page read the current MICR fields and amount. DisplayImageAndMicr stores the ItemDetail
 * and the read-only flag, resets the panel and fills both child controls at once. The panel's
 * load-content event refills them through the same ReloadImageAndMicr path. The item stays in
 * Session, so later postbacks see it, while the flags stay in ViewState. The public getters read
 * the MICR line control only once the panel content has loaded; before that they read the stored
 * ItemDetail.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Query;

// WebUserControl
public partial class ucItemImageAndMicr : System.Web.UI.UserControl
{
  // public properties
  public string ValidationGroup
  {
    get { return this.ViewState["ValidationGroup"] as string; }
    set { this.ViewState["ValidationGroup"] = value; }
  }

  public string AuxOnUs
  {
    get
    {
      // Until the panel has loaded its content, or when there is no MICR line control, the value
      // comes from the stored ItemDetail rather than the MICR field; EPC, RoutingNum and OnUs
      // follow the same fallback rule.
      if (!ucAjaxCollapsiblePanel.ContentLoaded || ucItemMicrLine == null)
        return this.ItemDetail.AuxOnUs;
      return ucItemMicrLine.AuxOnUs;
    }
  }

  public string EPC
  {
    get
    {
      if (!ucAjaxCollapsiblePanel.ContentLoaded || ucItemMicrLine == null)
        return this.ItemDetail.EPC;
      return ucItemMicrLine.EPC;
    }
  }

  public string RoutingNum
  {
    get
    {
      if (!ucAjaxCollapsiblePanel.ContentLoaded || ucItemMicrLine == null)
        return this.ItemDetail.RoutingNum9;
      return ucItemMicrLine.RoutingNum;
    }
  }

  public string OnUs
  {
    get
    {
      if (!ucAjaxCollapsiblePanel.ContentLoaded || ucItemMicrLine == null)
        return this.ItemDetail.OnUs;
      return ucItemMicrLine.OnUs;
    }
  }

  public decimal? Amount
  {
    get
    {
      // The amount in the MICR field is used only for paper capture items; for any other item, or
      // a null IsPaperCapture, the stored ItemAmount is returned.
      if (!ucAjaxCollapsiblePanel.ContentLoaded || ucItemMicrLine == null || !ItemDetail.IsPaperCapture.GetValueOrDefault(false))
        return this.ItemDetail.ItemAmount;
      return ucItemMicrLine.Amount;
    }
  }

  // protected properties
  protected ItemDetail ItemDetail
  {
    // Stored in Session under a key that starts with ClientID, so each instance has its own slot
    // and the value survives postbacks; it is null until DisplayImageAndMicr runs.
    get { return Session[ClientID + "_ItemDetail"] as ItemDetail; }
    set { Session[ClientID + "_ItemDetail"] = value; }
  }

  protected bool IsMicrReadOnly
  {
    get { return this.ViewState["IsMicrReadOnly"] == null ? false 
      : (bool) this.ViewState["IsMicrReadOnly"]; }
    set { this.ViewState["IsMicrReadOnly"] = value; }
  }

  // public functions
  public void DisplayImageAndMicr(ItemDetail itemDetail, bool isMicrReadOnly)
  {
    this.ItemDetail = itemDetail;
    this.IsMicrReadOnly = isMicrReadOnly;

    // ResetContent runs before the reload so the panel starts over for the new item; the reload
    // then fills both child controls right away.
    this.ucAjaxCollapsiblePanel.ResetContent();
    this.ReloadImageAndMicr();
  }

  // event handlers
  protected void ucAjaxCollapsiblePanel_OnLoadContent(Object sender, EventArgs e)
  {
    this.ReloadImageAndMicr();
  }

  protected void ucItemImageView_OnControlErrorHandler(Object sender, ControlErrorEventArgs e)
  {
    new DBLogger("Item Detail").LogErrorMessage(e.Exception, e.Message);
    this.ucAjaxCollapsiblePanel.ShowError(e.Message);
  }
  
  // private functions
  private void ReloadImageAndMicr()
  {
    try
    {
      // Both checks throw into the catch below, so a missing item shows the general error in the
      // panel rather than failing the page.
      if (this.ItemDetail == null)
        throw new Exception("Item detail is not set for loading the image and micr");
      if (this.ItemDetail.ItemIdentifier == null)
        throw new Exception("Item not set for loading the image and micr");

      // set the image
      if (this.ucItemImageView != null)
        this.ucItemImageView.DisplayImages(this.ItemDetail.ItemIdentifier.ForwardItemIDAsNeg1, this.ItemDetail.ItemIdentifier.ReturnItemIDAsNeg1,
          this.ItemDetail.ItemIdentifier.CreditItemIDAsNeg1);

      // set the micr line, editable unless this is a paper capture item
      if (this.ucItemMicrLine != null)
      {
        // A paper capture item gives isEditable false and isImageMicrReadOnly true, and the last
        // argument equals isImageMicrReadOnly; a null IsPaperCapture counts as false.
        bool isEditable = !ItemDetail.IsPaperCapture.GetValueOrDefault(false);
        bool isImageMicrReadOnly = ItemDetail.IsPaperCapture.GetValueOrDefault(false);
        this.ucItemMicrLine.DisplayMicrLine(this.ItemDetail, this.IsMicrReadOnly, isEditable, isImageMicrReadOnly, !isEditable);
        this.ucItemMicrLine.DataBind();
      }
    }
    catch (Exception ex)
    {
      // Every failure here, from the checks or from either child control, is logged and shown in
      // the panel, and the exception is not rethrown.
      string errorMessage = "Error loading item image and/or micr line.";
      new DBLogger("Item Detail").LogErrorMessage(ex, errorMessage);
      this.ucAjaxCollapsiblePanel.ShowError(errorMessage);
    }
  }
}
