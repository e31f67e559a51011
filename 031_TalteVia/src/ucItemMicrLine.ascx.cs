/*
 * Shows one item's MICR line fields in a FormView and returns their values to the host page.
 * DisplayMicrLine stores the item in session under a key that includes ClientID and keeps the
 * display flags in ViewState. It then binds the form in edit mode. Each public value getter
 * prefers the current form text and falls back to the stored item when the lookup returns null.
 * The server validators call the shared Validation helpers.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL.Query;

public partial class ucItemMicrLine : UserControl
{
    #region Properties
    public string ValidationGroup
    {
        get { return ViewState["ValidationGroup"] as string; }
        set { ViewState["ValidationGroup"] = value; }
    }

    /// <summary>
    /// ?? falls back only on null, so an empty text box returns an empty string and not the stored
    /// value.
    /// </summary>
    public string AuxOnUs { get { return frmMicr.GetTextBoxText("txtAuxOnUs") ?? ItemDetail?.AuxOnUs; } }

    public string EPC { get { return frmMicr.GetTextBoxText("txtEPC") ?? ItemDetail?.EPC; } }

    /// <summary>
    /// The fallback reads the stored item's RoutingNum9.
    /// </summary>
    public string RoutingNum { get { return frmMicr.GetTextBoxText("txtRoutingNum") ?? ItemDetail?.RoutingNum9; } }

    public string OnUs { get { return frmMicr.GetTextBoxText("txtOnUs") ?? ItemDetail?.OnUs; } }

    public decimal? Amount
    {
        get
        {
            string amountText = frmMicr.GetTextBoxText("txtItemAmountNoDecimal");
            // Unlike the string getters, blank or whitespace text also falls back to the stored
            // amount. Convert.ToDecimal uses the current culture and throws on text that isn't
            // numeric, so "1250" gives 1250 with no decimal point added.
            return !string.IsNullOrWhiteSpace(amountText) ? (decimal?)Convert.ToDecimal(amountText) : ItemDetail?.ItemAmount;
        }
    }


    /// <summary>
    /// ClientID in the key keeps separate items for two instances on the same page; the item stays
    /// in session across postbacks until it is replaced.
    /// </summary>
    protected ItemDetail ItemDetail { get { return Session[ClientID + "_ItemDetail"] as ItemDetail; } set { Session[ClientID + "_ItemDetail"] = value; } }

    protected bool IsReadOnly
    {
        // Each ViewState flag in this region reads as false until it is set.
        get { return ViewState["IsReadOnly"] == null ? false : (bool)ViewState["IsReadOnly"]; }
        set { ViewState["IsReadOnly"] = value; }
    }

    protected bool IsAmountReadOnly
    {
        get { return ViewState["IsAmountReadOnly"] == null ? false : (bool)ViewState["IsAmountReadOnly"]; }
        set { ViewState["IsAmountReadOnly"] = value; }
    }

    protected bool EnabledRequiredFieldValidation
    {
        get { return ViewState["EnabledRequiredFieldValidation"] == null ? false : (bool)ViewState["EnabledRequiredFieldValidation"]; }
        set { ViewState["EnabledRequiredFieldValidation"] = value; }
    }

    protected bool DisplayAmountWithDecimal
    {
        get { return ViewState["DisplayAmountWithDecimal"] == null ? false : (bool)ViewState["DisplayAmountWithDecimal"]; }
        set { ViewState["DisplayAmountWithDecimal"] = value; }
    }

    #endregion Properties

    #region Public Methods

    /// <summary>
    /// Stores the state before binding, because the getters and validators read it on later
    /// postbacks.
    /// </summary>
    public void DisplayMicrLine(ItemDetail itemDetail,
        bool isReadOnly,
        bool isAmountReadOnly = true,
        bool enabledRequiredFieldValidation = false,
        bool displayAmountWithDecimal = false)
    {
        ItemDetail = itemDetail;
        IsReadOnly = isReadOnly;
        IsAmountReadOnly = isAmountReadOnly;
        EnabledRequiredFieldValidation = enabledRequiredFieldValidation;
        DisplayAmountWithDecimal = displayAmountWithDecimal;

        // Skips binding when the form control doesn't exist; the state above is still saved.
        if (frmMicr != null)
        {
            // A one-element array makes the FormView show exactly this item; ChangeMode comes
            // before DataBind so the edit template is the one that gets bound.
            frmMicr.DataSource = new ItemDetail[] { ItemDetail };
            frmMicr.ChangeMode(FormViewMode.Edit);
            frmMicr.DataBind();
        }
    }

    #endregion Public Methods

    #region Event Handlers

    protected void MicrField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        args.IsValid = Validation.IsValidMicr(args.Value);
    }

    protected void OnUs_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        Validation.OnUs_OnServerValidate(source, args);
    }

    protected void Amount_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        // When decimals aren't displayed, any "." fails at once: "12.50" is invalid, while "1250"
        // goes on to IsValidAmount.
        if (!this.DisplayAmountWithDecimal && args.Value.Contains("."))
        {
            args.IsValid = false;
            return;
        }

        args.IsValid = Validation.IsValidAmount(args.Value, true);
    }

    protected void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        args.IsValid = Validation.IsSqlSafe(args.Value);
    }

    #endregion Event Handlers
}
