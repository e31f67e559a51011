/*
 * Shows a local report filtered by a date range. On first load the range defaults to week-to-date
 * and the report gets start, end and bank-name parameters. Each later range change from the filter
 * control resends the dates and refreshes the report, and the data source reads the same range
 * when it queries.
 */
using System;
using System.Configuration;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.Reporting.WebForms;

using GaltaVia;

public partial class AMP_X9Reports : AuthorizedPageBase
{
    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            if (!Page.IsPostBack)
            {
                ucDateRangeFilter1.Reset(ucDateRangeFilter.DateRange.WeekToDate);

                X9MasterPage parent = Master;
                parent.PageTitle = "Reports";

                String bankName = ConfigurationManager.AppSettings["CompanyName"].ToString();

                List<ReportParameter> parameters = GrabDates();
                parameters.Add(new ReportParameter("BankName", bankName));
                ReportViewer1.LocalReport.SetParameters(parameters);
            }

            // Event subscriptions are not kept between requests, so the handler is attached on
            // every load, postbacks included, for the filter's notification to reach this page.
            ucDateRangeFilter1.NotifyParentHandler += new EventHandler(ucDateRangeFilter1_NotifyParentHandler);
        }
        catch (Exception ex)
        {
            throw new Exception("Error loading page for reports", ex);
        }
    }

    void ucDateRangeFilter1_NotifyParentHandler(object sender, EventArgs e)
    {
        List<ReportParameter> parameters = GrabDates();
        ReportViewer1.LocalReport.SetParameters(parameters);
        ReportViewer1.LocalReport.Refresh();
    }

    private List<ReportParameter> GrabDates()
    {
        List<ReportParameter> parameter = new List<ReportParameter>();

        DateTime fromDate = Convert.ToDateTime(ucDateRangeFilter1.FromDate);
        DateTime toDate = Convert.ToDateTime(ucDateRangeFilter1.ToDate);

        // Report parameters are passed as strings, so both dates go in as short date text in the
        // server's current culture.
        String fromDateLocal = fromDate.ToShortDateString();
        String toDateLocal = toDate.ToShortDateString();

        parameter.Add(new ReportParameter("StartDate", fromDateLocal));
        parameter.Add(new ReportParameter("EndDate", toDateLocal));

        return parameter;
    }
    protected void ObjectDataSource1_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        MelsaRia.X9SQL.Query.QueryOptions queryOptions = new MelsaRia.X9SQL.Query.QueryOptions();
        queryOptions.QueryRows = MelsaRia.X9SQL.Query.EQueryRows.ALL_ROWS;

        // Unlike GrabDates, the stored query gets the dates as DateTime values, not formatted
        // text.
        DateTime fromDate = Convert.ToDateTime(ucDateRangeFilter1.FromDate);
        DateTime toDate = Convert.ToDateTime(ucDateRangeFilter1.ToDate);

        // Input parms. Don't change the order of these. They should come into the DS in the same order declared
        // for in the actual SP.
        e.InputParameters["o"] = queryOptions;
        e.InputParameters["StartDate"] = fromDate;
        e.InputParameters["EndDate"] = toDate;

        // Return files are left out, and rows come back in ascending order.
        e.InputParameters["excludeReturnFiles"] = true;
        e.InputParameters["ascending"] = true;
    }
}
