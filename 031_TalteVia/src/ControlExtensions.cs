/*
 * Extension methods that find a child control by ID under a parent and read its value. They return
 * null or a caller-supplied default, not an exception, when the parent is null, the control is
 * missing or of another type, or the value is blank. The drop-down and check box readers also
 * treat a hidden control as absent, while the text box readers do not check visibility.
 */
using System;
using System.Data.SqlClient;
using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Entity;
using MelsaRia.X9SQL.Query;

public static class ControlExtensions
{
    public static string GetTextBoxText(this System.Web.UI.Control parent, string controlId)
    {
        if (parent == null) return null;

        var tb = parent.FindControl(controlId) as System.Web.UI.WebControls.TextBox;
        // Whitespace-only text is reported as null, so callers see blank and missing boxes alike.
        if (tb != null && !string.IsNullOrWhiteSpace(tb.Text))
        {
            return tb.Text;
        }
        return null;
    }

    public static DateTime? GetTextBoxDateTime(this System.Web.UI.Control parent, string controlId)
    {
        if (parent == null) return null;

        var tb = parent.FindControl(controlId) as System.Web.UI.WebControls.TextBox;
        if (tb != null)
        {
            // Any parse failure, including on empty text, yields null instead of an exception.
            try
            {
                return DateTime.Parse(tb.Text);
            }
            catch
            {
                return null;
            }
        }
        return null;
    }

    public static System.Web.UI.WebControls.DropDownList GetDropDownList(this System.Web.UI.Control parent, string controlId)
    {
        if (parent == null) return null;

        var ddl = parent.FindControl(controlId) as System.Web.UI.WebControls.DropDownList;
        if (ddl == null) return null;
        if (!ddl.Visible) return null;
        return ddl;
    }

    public static string GetDropDownListSelectedValue(this System.Web.UI.Control parent, string controlId)
    {
        // Because this goes through GetDropDownList, a hidden list also yields null here.
        var ddl = GetDropDownList(parent, controlId);
        if (ddl != null && !string.IsNullOrWhiteSpace(ddl.SelectedValue))
        {
            return ddl.SelectedValue;
        }
        return null;
    }

    public static bool GetCheckBoxChecked(this System.Web.UI.Control parent, string checkboxControlId, bool defaultValue = false)
    {
        if (parent == null) return defaultValue;

        var checkBox = parent.FindControl(checkboxControlId) as System.Web.UI.WebControls.CheckBox;
        if (checkBox == null) return defaultValue;
        if (!checkBox.Visible) return defaultValue;

        return checkBox.Checked;
    }
}
