using System;

using System.Collections.Generic;
using System.Configuration;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.Reporting.WebForms;

using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL;
using GaltaVia;
using Microsoft.SqlServer;

public partial class BELTALIA_X9UsageReport : AuthorizedPageBase
{
    public new X9MasterPage Master { get { return (X9MasterPage)base.Master; } }

    /// <summary>
    /// Sets the report title, bank name and date strings once, on the first request only; postbacks
    /// keep what the viewer already holds.
    /// </summary>
    protected void Page_Load(object sender, EventArgs e)
    {
        try
        {
            if (!Page.IsPostBack)
            {
                X9MasterPage mp = Master;
                mp.PageTitle = "Reports";

                string companyName = ConfigurationManager.AppSettings["CompanyName"].ToString();
                List<ReportParameter> parms = GrabDates();
                parms.Add(new ReportParameter("BankName", companyName));

                ReportViewer1.LocalReport.SetParameters(parms);
            }

        }
        catch (Exception exc)
        {
            throw (new Exception("Error loading page for usage report", exc));
        }
    }

    private DateTime GetStartDate()
    {
        // January 1 of last year, so a page hit on any day of 2024 reports from 1/1/2023 to today.
        return new DateTime(DateTime.Now.Year - 1, 1, 1);
    }

    private List<ReportParameter> GrabDates()
    {
        List<ReportParameter> parmList = new List<ReportParameter>();

        // The original report wanted the dates to access report data as parameters.
        // Unfortunately, the parameters were captured at design time and unchangeable.
        // (Note the dates in the stored procedure are overridden.) These are passed to the report
        // but as strings that are not used but could be to pass like reports with dynamic dates.

        string startDateString, endDateString;

        // The start string comes from the same GetStartDate the data source uses, so the label
        // dates and the queried data stay in step.
        DateTime dt = GetStartDate();
        startDateString = dt.ToShortDateString();
        endDateString = DateTime.Now.ToShortDateString();
        parmList.Add(new ReportParameter("StartDate", startDateString));
        parmList.Add(new ReportParameter("EndDate", endDateString));

        return parmList;
    }

    protected void ObjectDataSource1_Selecting(object sender, ObjectDataSourceSelectingEventArgs e)
    {
        // Feeds the data query the same start date as the report parameters; without it the query
        // runs with no date from this page.
        e.InputParameters["StartDate"] = GetStartDate();
    }
}
