/*
 * Edits the MICR line of one item through a FormView bound to a one-element ItemDetail array.
 * DisplayMicrLine must be called first: it stores the item in session under this control's
 * ClientID and the display flags in ViewState, then binds in edit mode. The public getters read
 * the form's text boxes and fall back to the stored item. Server validators check each field
 * against the Validation helpers, and the amount check also depends on DisplayAmountWithDecimal.
 */
using System;
using System.Drawing;
using System.Web;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL.Query;

public class ucItemMicrLine : System.Web.UI.UserControl
{
    protected FormView frmMicr;

    #region Public Properties

    /// <summary>
    /// Returns null when never set, because of the as-cast.
    /// </summary>
    public string ValidationGroup
    {
        get { return ViewState["ValidationGroup"] as string; }
        set { ViewState["ValidationGroup"] = value; }
    }

    /// <summary>
    /// Any non-null text from the box wins over the stored value, including an empty string; the
    /// stored AuxOnUs is used only when the lookup returns null. EPC, RoutingNum and OnUs follow
    /// the same rule, with RoutingNum falling back to RoutingNum9.
    /// </summary>
    public string AuxOnUs
    {
        get
        {
            string auxOnUs = frmMicr.GetTextBoxText("txtAuxOnUs");
            if (auxOnUs != null)
                return auxOnUs;
            if (ItemDetail != null)
                return ItemDetail.AuxOnUs;
            return null;
        }
    }

    public string EPC
    {
        get
        {
            string epc = frmMicr.GetTextBoxText("txtEPC");
            if (epc != null)
                return epc;
            if (ItemDetail != null)
                return ItemDetail.EPC;
            return null;
        }
    }

    public string RoutingNum
    {
        get
        {
            string routingNum = frmMicr.GetTextBoxText("txtRoutingNum");
            if (routingNum != null)
                return routingNum;
            if (ItemDetail != null)
                return ItemDetail.RoutingNum9;
            return null;
        }
    }

    public string OnUs
    {
        get
        {
            string onUs = frmMicr.GetTextBoxText("txtOnUs");
            if (onUs != null)
                return onUs;
            if (ItemDetail != null)
                return ItemDetail.OnUs;
            return null;
        }
    }

    /// <summary>
    /// Unlike the string getters, blank or whitespace text falls back to the stored ItemAmount.
    /// Non-numeric text makes Convert.ToDecimal throw a FormatException.
    /// </summary>
    public decimal? Amount
    {
        get
        {
            string amount = frmMicr.GetTextBoxText("txtItemAmountNoDecimal");
            if (!string.IsNullOrWhiteSpace(amount))
                return Convert.ToDecimal(amount);
            if (ItemDetail != null)
                return ItemDetail.ItemAmount;
            return null;
        }
        set
        {
            // Null clears the box; other values get two decimals, so 12.5 becomes "12.50".
            string amount = value == null ? "" : string.Format("{0:0.00}", value);
            frmMicr.SetTextBoxText("txtItemAmountNoDecimal", amount);
        }
    }

    #endregion

    #region Private Properties

    /// <summary>
    /// Kept in session, keyed by ClientID, so the item survives postbacks and two instances on one
    /// page keep separate items.
    /// </summary>
    protected ItemDetail ItemDetail
    {
        get { return Session[ClientID + "_ItemDetail"] as ItemDetail; }
        set { Session[ClientID + "_ItemDetail"] = value; }
    }

    protected bool IsReadOnly
    {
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

    #endregion

    #region Public Methods

    /// <summary>
    /// State is stored before binding so the getters and validators see it during data binding. The
    /// form is bound to a single-element array in edit mode, so the template's text boxes exist. By
    /// default the amount is read-only, required-field validation is off and the amount is shown
    /// without decimals.
    /// </summary>
    public void DisplayMicrLine(ItemDetail itemDetail, bool isReadOnly, bool isAmountReadOnly = true, bool enabledRequiredFieldValidation = false, bool displayAmountWithDecimal = false)
    {
        ItemDetail = itemDetail;
        IsReadOnly = isReadOnly;
        IsAmountReadOnly = isAmountReadOnly;
        EnabledRequiredFieldValidation = enabledRequiredFieldValidation;
        DisplayAmountWithDecimal = displayAmountWithDecimal;

        if (frmMicr != null)
        {
            frmMicr.DataSource = new ItemDetail[] { ItemDetail };
            frmMicr.ChangeMode(FormViewMode.Edit);
            frmMicr.DataBind();
        }
    }

    /// <summary>
    /// Requires a prior DisplayMicrLine so the session item exists. The box gets ToString output
    /// with no fixed decimals, so 12.5 shows as "12.5", unlike the two-decimal Amount setter; the
    /// box is also coloured blue.
    /// </summary>
    public void UpdateItemAmount(decimal? itemAmount)
    {
        ItemDetail.ItemAmount = itemAmount;
        if (frmMicr != null)
        {
            TextBox txtItemAmt = frmMicr.FindControl("txtItemAmountNoDecimal") as TextBox;
            if (txtItemAmt != null)
            {
                txtItemAmt.Text = itemAmount.HasValue ? itemAmount.Value.ToString() : "";
                txtItemAmt.BackColor = Color.Blue;
            }
        }
    }

    #endregion

    #region Validation Rules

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
        // When decimals are not displayed, any dot fails validation: "1250" goes on to
        // IsValidAmount, while "12.50" is rejected at once.
        if (!DisplayAmountWithDecimal && args.Value.Contains("."))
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

    #endregion
}
