using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

public static class ControlExtensions
{

    /// <summary>
    /// Returns null when parent is null, the control is not a TextBox, or its text is empty or
    /// whitespace. Non-blank text is returned untrimmed.
    /// </summary>
    public static String GetTextBoxText(this Control parent, string controlId)
    {
        // Control reference is null or incorrect
        if (parent == null)
        {
            return null;
        }
        
        // Reference is not to a texbox or textbox has no text.
        var textbox = parent.FindControl(controlId) as TextBox;
        if (textbox != null && !String.IsNullOrWhiteSpace(textbox.Text))
        {
            return textbox.Text;
        }

        return null;
    }

    /// <summary>
    /// Returns true only when a TextBox with this ID was found and its Text was assigned.
    /// </summary>
    public static bool SetTextBoxText(this Control parent, string controlId, string text)
    {
        bool result = false;
        
        // Control reference is null or incorrect
        if (parent == null)
        {
            return false;
        }

        // Reference is not to a texbox.
        var textbox = parent.FindControl(controlId) as TextBox;
        if (textbox != null)
        {
            textbox.Text = text;
            result = true;
        }

        return result;
    }

    /// <summary>
    /// Returns null for a missing control or for text DateTime.Parse rejects, including empty text.
    /// Parsing follows the current culture.
    /// </summary>
    public static DateTime? GetTextBoxDateTime(this Control parent, string controlId)
    {
        // Control reference is null or incorrect
        if (parent == null)
        {
            return null;
        }

        // Reference is not to a texbox or textbox has no valid date.
        var textbox = parent.FindControl(controlId) as TextBox;
        if (textbox != null)
        {
            try
            {
                return DateTime.Parse(textbox.Text);
            }
            catch
            {
                return null;
            }
        }

        return null;
    }

    /// <summary>
    /// A hidden dropdown is treated as absent, so values from controls not shown are ignored.
    /// </summary>
    public static DropDownList GetDropDownList(this Control parent, string controlId)
    {
        // Control reference is null or incorrect
        if (parent == null)
        {
            return null;
        }

        // Reference is not to a dropdown list.
        var dropDown = parent.FindControl(controlId) as DropDownList;
        if (dropDown == null)
        {
            return null;
        }

        // The dropdown list is not visible so ignore it
        if (!dropDown.Visible)
        {
            return null;
        }

        return dropDown;
    }

    public static String GetDropDownListSelectedValue(this Control parent, string controlId)
    {
        // Get the dropdown list. It will be null if not present or not visible.
        var dropDown = GetDropDownList(parent, controlId);

        // No selected value.
        if (dropDown == null || String.IsNullOrWhiteSpace(dropDown.SelectedValue))
        {
            return null;
        }

        return dropDown.SelectedValue;
    }

    /// <summary>
    /// Returns defaultValue when parent is null, the control is not a CheckBox, or it is hidden.
    /// Otherwise returns its Checked state.
    /// </summary>
    public static bool GetCheckBoxChecked(this Control parent, string checkboxControlId, bool defaultValue = false)
    {
        if (parent == null)
        {
            return defaultValue;
        }

        var ckb = parent.FindControl(checkboxControlId) as CheckBox;
        if (ckb == null)
        {
            return defaultValue;
        }

        if (!ckb.Visible)
        {
            return defaultValue;
        }

        return ckb.Checked;
    }

}
