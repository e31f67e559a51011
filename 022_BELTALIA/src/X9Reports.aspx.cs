/*
 * Shows a local ReportViewer report filtered by a date range control. On the first load the range
 * is set to last week, and StartDate, EndDate and the CompanyName app setting (as BankName) become
 * report parameters. When the filter notifies the page, only the dates are sent again and the
 * report is refreshed. The object data source reads the same filter dates for its query, together
 * with fixed options.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.Reporting.WebForms;
using X9SQLQuery=MelsaRia.X9SQL.Query;
using System.Configuration;

public partial class BELTALIA_X9Reports : AuthorizedPageBase
{
    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            if (!Page.IsPostBack)
            {
                ucDateRangeFilter1.Reset(ucDateRangeFilter.DateRange.LastWeek);

                //Set Bank Name
                X9MasterPage masterPage = Master as X9MasterPage;
                masterPage.PageTitle = "Reports";

                // If the CompanyName setting is absent, ToString throws here and the load fails
                // through the wrapper below.
                String bankName =
                    System.Configuration.ConfigurationManager.AppSettings["CompanyName"].ToString();

                List<ReportParameter> parms = GrabDates();

                parms.Add(new ReportParameter("BankName", bankName));

                ReportViewer1.LocalReport.SetParameters(parms);
            }
            // Subscribed on every load: the filter changes on postbacks, and event subscriptions
            // are not kept across them.
            ucDateRangeFilter1.NotifyParentHandler += new EventHandler(ucDateRangeFilter1_NotifyParentHandler);
        }
        catch (Exception exc)
        {
            // Errors are rethrown wrapped rather than shown on the page, so they reach the site's
            // error handling.
            throw new Exception("Error loading page for reports", exc);
        }
    }

    private void ucDateRangeFilter1_NotifyParentHandler(object sender, EventArgs e)
    {
        // Reset dates
        List<ReportParameter> parms = GrabDates();
        // Only the date parameters are sent again here; BankName is set only on the first load.
        ReportViewer1.LocalReport.SetParameters(parms);
        ReportViewer1.LocalReport.Refresh();
    }

    private List<ReportParameter> GrabDates()
    {
        List<ReportParameter> parms = new List<ReportParameter>();
        DateTime fromDate = Convert.ToDateTime(ucDateRangeFilter1.FromDate);
        DateTime toDate = Convert.ToDateTime(ucDateRangeFilter1.ToDate);
        // Dates go to the report as text in the current culture's short date pattern, with the
        // time part dropped.
        string startDate = fromDate.ToShortDateString();
        string endDate = toDate.ToShortDateString();
        parms.Add(new ReportParameter("StartDate", startDate));
        parms.Add(new ReportParameter("EndDate", endDate));

        return parms;
    }

    protected void ObjectDataSource1_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        X9SQLQuery.QueryOptions options = new X9SQLQuery.QueryOptions();
        options.QueryRows = X9SQLQuery.EQueryRows.All;

        DateTime fromDate = Convert.ToDateTime(ucDateRangeFilter1.FromDate);
        DateTime toDate = Convert.ToDateTime(ucDateRangeFilter1.ToDate);

        // These keys must match the parameter names of the data source's select method.
        e.InputParameters["o"] = options;
        e.InputParameters["StartDate"] = fromDate;
        e.InputParameters["EndDate"] = toDate;
        // These flags are fixed and do not depend on the filter.
        e.InputParameters["excludeReturnFiles"] = true;
        e.InputParameters["ascending"] = true;
        e.InputParameters["inReturnsMode"] = false;
    }
}
