using System;
using System.Configuration;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Microsoft.Reporting.WebForms;

/// <summary>
/// AMP_X9VendorReport
/// </summary>
public class AMP_X9VendorReport : System.Web.UI.Page, System.Web.SessionState.IRequiresSessionState {

	protected ucDateRangeFilter ucDateRangeFilter1;
	protected ReportViewer ReportViewer1;
	protected ObjectDataSource ObjectDataSource2;
	protected ObjectDataSource ObjectDataSource3;
	protected ObjectDataSource ObjectDataSource5;
	protected ObjectDataSource ObjectDataSource4;

	protected System.Web.Profile.DefaultProfile Profile {
		get {
			return ((System.Web.Profile.DefaultProfile)(this.Context.Profile));
		}
	}
	///<summary>Strongly typed application class.</summary>
	protected new X9Web.global_asax ApplicationInstance {
		get {
			return ((X9Web.global_asax)(this.Context.ApplicationInstance));
		}
	}

	public new X9MasterPage Master {
		get {
			return (X9MasterPage)base.Master;
		}
	}

	protected void Page_Load(object sender, EventArgs e) {
		// The filter defaults to this week only on first load, so a range chosen later survives
		// postbacks.
		if (!Page.IsPostBack) {
			// Set the intial dates on the date filter UC
			ucDateRangeFilter1.Reset(ucDateRangeFilter.DateRange.WeekToDate);

			X9MasterPage masterPage = Master;
			masterPage.PageTitle = "Vendor Summary Report";

			//Pull the dates and other report settings and post it to the report viewer.
			string bankName = System.Configuration.ConfigurationManager.AppSettings["CompanyName"].ToString();

			List<ReportParameter> parameters = GrabDates();
			parameters.Add(new ReportParameter("BankName", bankName));
			ReportViewer1.LocalReport.SetParameters(parameters);
		}
		// Subscribed on every request, because event handlers are not kept across postbacks and
		// filter changes would otherwise be missed.
		ucDateRangeFilter1.NotifyParentHandler += new EventHandler(ucDateRangeFilter1_NotifyParentHandler);
	}//EO PageLoad

	/// <summary>
	/// Runs when the date filter changes; BankName was set on the first load and is not resent
	/// here.
	/// </summary>
	private void ucDateRangeFilter1_NotifyParentHandler(object sender, EventArgs e) {
		List<ReportParameter> parameters = GrabDates();
		ReportViewer1.LocalReport.SetParameters(parameters);
		ReportViewer1.LocalReport.Refresh();
	}

	/// <summary>
	/// Grabs the dates that were selected from the Date Range controls
	/// </summary>
	private List<ReportParameter> GrabDates() {
		// Dates are passed as short date strings in the server culture, e.g. 3/4/2024 under en-US,
		// so the report must parse them the same way.
		List<ReportParameter> parameters = new List<ReportParameter>();

		//Pull and extract the dates from what was selected inthe calendar.  
		DateTime StartDate = Convert.ToDateTime(ucDateRangeFilter1.FromDate);
		DateTime EndDate = Convert.ToDateTime(ucDateRangeFilter1.ToDate);
		string start = StartDate.ToShortDateString();
		string end = EndDate.ToShortDateString();

		//sets the selected dates to the reports parameters
		parameters.Add(new ReportParameter("StartDate", start));
		parameters.Add(new ReportParameter("EndDate", end));

		return parameters;
	}//EO GrabDates

	/// <summary>
	/// The data sources receive DateTime values, not the strings the report parameters use, so both
	/// must come from the same filter values to stay in step.
	/// </summary>
	protected void ObjectDataSource2_Selecting(object sender, ObjectDataSourceSelectingEventArgs e) {
		DateTime StartDate = Convert.ToDateTime(ucDateRangeFilter1.FromDate);
		DateTime EndDate = Convert.ToDateTime(ucDateRangeFilter1.ToDate);
		e.InputParameters["StartDate"] = StartDate;
		e.InputParameters["EndDate"] = EndDate;
	}

	protected void ObjectDataSource3_Selecting(object sender, ObjectDataSourceSelectingEventArgs e) {
		// QueryRows is set to All so the report gets every matching row rather than one page of
		// them.
		MelsaRia.X9SQL.Query.QueryOptions queryOptions = new MelsaRia.X9SQL.Query.QueryOptions();
		queryOptions.QueryRows = MelsaRia.X9SQL.Query.EQueryRows.All;
		//Pull and extract the dates from what was selected inthe calendar.  
		DateTime StartDate = Convert.ToDateTime(ucDateRangeFilter1.FromDate);
		DateTime EndDate = Convert.ToDateTime(ucDateRangeFilter1.ToDate);
		e.InputParameters["o"] = queryOptions;
		e.InputParameters["StartDate"] = StartDate;
		e.InputParameters["EndDate"] = EndDate;
	}

	protected void ObjectDataSource4_Selecting(object sender, ObjectDataSourceSelectingEventArgs e) {
		MelsaRia.X9SQL.Query.QueryOptions queryOptions = new MelsaRia.X9SQL.Query.QueryOptions();
		queryOptions.QueryRows = MelsaRia.X9SQL.Query.EQueryRows.All;
		//Pull and extract the dates from what was selected inthe calendar.  
		DateTime StartDate = Convert.ToDateTime(ucDateRangeFilter1.FromDate);
		DateTime EndDate = Convert.ToDateTime(ucDateRangeFilter1.ToDate);
		e.InputParameters["o"] = queryOptions;
		e.InputParameters["StartDate"] = StartDate;
		e.InputParameters["EndDate"] = EndDate;
	}

	/// <summary>
	/// Same date range as the other data sources; the filter is read again here, so a change takes
	/// effect on the next select.
	/// </summary>
	protected void ObjectDataSource5_Selecting(object sender, ObjectDataSourceSelectingEventArgs e) {
		DateTime StartDate = Convert.ToDateTime(ucDateRangeFilter1.FromDate);
		DateTime EndDate = Convert.ToDateTime(ucDateRangeFilter1.ToDate);
		e.InputParameters["StartDate"] = StartDate;
		e.InputParameters["EndDate"] = EndDate;
	}
}//EO Class
