/*
 * Turns a browse request's row limit, status filter and field criteria into an HTML summary shown
 * in lblSummary, with FieldDisplayName supplying the label for each field.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using Image = GaltaVia.Image;
using MelsaRia.X9SQL.Query;

public class ucCriteriaSummary : UserControl
{
    protected Label lblSummary;

    protected void Page_Load(object sender, EventArgs e)
    {
    }

    public void ShowSummary(List<ItemDetailCriteriaP> criteriaList, int ShowCount, GaltaVia.BrowseEventArgs.BrowseStatus status)
    {
        StringBuilder sb = new StringBuilder();
        // A ShowCount of -1 picks the text with no placeholder, so the count is dropped; any other
        // value, e.g. 50, gives First 50 records.
        sb.AppendFormat((ShowCount == -1 ? "All Records" : "First {0} records"), ShowCount);
        sb.AppendFormat( (status == GaltaVia.BrowseEventArgs.BrowseStatus.All ? " of ANY status<br/>":" where status is {0}<br/>" ), status.ToString());
        foreach (ItemDetailCriteriaP criteria in criteriaList)
        {
            if (criteria.FieldTag != EItemDetailField.ShowOverrides)
            {
                // A non-empty EqualValue wins, and only when it is empty is the criterion shown as
                // a low-high range. Values are HTML-encoded because the label text is rendered as
                // markup.
                if (criteria.EqualValue.Length > 0)
                {
                    if (criteria.CompareMethod == EFieldCompareMethod.Like)
                        sb.AppendFormat(" {0} contains {1}<br/>", FieldDisplayName(criteria.FieldTag), HttpUtility.HtmlEncode(criteria.EqualValue));
                    else
                        sb.AppendFormat(" {0} equals {1}<br/>", FieldDisplayName(criteria.FieldTag), HttpUtility.HtmlEncode(criteria.EqualValue));
                }
                else
                {
                    sb.AppendFormat(" {0} between {1} and {2}<br/>", FieldDisplayName(criteria.FieldTag), HttpUtility.HtmlEncode(criteria.LowValue), HttpUtility.HtmlEncode(criteria.HighValue));
                }
            }
        }
        lblSummary.Text = sb.ToString();
    }
    string FieldDisplayName(EItemDetailField FieldTag)
    {
        // Only two fields get hand-written names; every other field shows its enum member name.
        switch (FieldTag)
        {
            case EItemDetailField.PayorEndorsementDate:
                return "Payor Endorsement Date";

            case EItemDetailField.PayorDIN:
                return "Payor DIN";

            default:
                return FieldTag.ToString();

        }
    }
}
