using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using MelsaRia.X9SQL.Query;
using System.Collections.Generic;
using System.Text;

namespace GaltaVia
{
    /// <summary>
    /// user control which shows a summary of what the criteria the user has selected in BrowseTran.aspx
    /// </summary>
    public partial class ucCriteriaSummary : System.Web.UI.UserControl
    {
        /// <summary>
        /// Standard Page LOad event.
        /// </summary>
        /// <param name="sender">sender which executed this event, i.e. the Page</param>
        /// <param name="e">event arguments</param>
        protected void Page_Load(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Show and calculate the criteria summary based in list of criterias, criteria limitation (-1 = none)
        /// and the browseable status.
        /// </summary>
        /// <param name="criteriaList">list of criterias</param>
        /// <param name="ShowCount">-1 = no count limitation, otherwise - criteria limitation</param>
        /// <param name="status">browseable status</param>
        public void ShowSummary(List<ItemDetailCriteria> criteriaList, int ShowCount, BrowseEventArgs.BrowseStatus status)
        {
            StringBuilder summary = new StringBuilder();

            // first line - show count
            summary.AppendFormat(ShowCount == -1 ? "All Records" : "First {0} records", ShowCount);
            // second line - status or all
            summary.AppendFormat(
                (status == BrowseEventArgs.BrowseStatus.All)
                    ? " of ANY status<br/>"
                    : " where status is {0}<br/>",
                status.ToString());
            
            // loop through each criteria and add a line with more details; skip status, because we just did it above
            foreach (ItemDetailCriteria crit in criteriaList)
            {
                // Status criteria are skipped because the status line above already covers them.
                if (crit.FieldTag != EItemDetailField.ItemStatus)
                {
                    // A non-empty EqualValue takes priority over LowValue and HighValue. A null
                    // EqualValue throws here.
                    if ( crit.EqualValue.Length > 0 ) // either == or :like:
                    {
                        if (crit.CompareMethod == EFieldCompareMethod.Like)
                        {
                            // Values are HTML-encoded because the text goes into the label as raw
                            // HTML next to the br tags.
                            summary.AppendFormat(" {0} contains {1}<br/>", FieldDisplayName(crit.FieldTag), HttpUtility.HtmlEncode(crit.EqualValue));
                        }
                        else
                        {
                            summary.AppendFormat(" {0} equals {1}<br/>", FieldDisplayName(crit.FieldTag), HttpUtility.HtmlEncode(crit.EqualValue));
                        }
                    }
                    else  // low/high
                    {
                        summary.AppendFormat(" {0} between {1} and {2}<br/>", FieldDisplayName(crit.FieldTag), HttpUtility.HtmlEncode(crit.LowValue), HttpUtility.HtmlEncode(crit.HighValue));
                    }
                }
            }

            // show control to user
            this.lblSummary.Text =  summary.ToString();
        }

        /// <summary>
        /// helper function which converts the field criteria to a display value
        /// </summary>
        /// <param name="FieldTag">tag or field</param>
        /// <returns></returns>
        private string FieldDisplayName(EItemDetailField FieldTag)
        {
            switch (FieldTag)
            {
                case EItemDetailField.PayorSequenceNum: return "Payor DIN"; 
                case EItemDetailField.PayorBusinessDate: return "Payor Endorsement Date"; 
                // Fields without a special label show their enum member name.
                default: return FieldTag.ToString();
            }
        }
   }
}
