using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using MelsaRia.X9SQL;
using GaltaVia;



namespace X9Web
{
	public class global_asax: Global
	{
		#region Application Events

		private void Application_Start(object sender, EventArgs e)
		{
			// Code that runs on application startup
		}

		private void Application_End(object sender, EventArgs e)
		{
			//  Code that runs on application shutdown
			DBLogger l=new DBLogger();
			l.LogInformationMessage("User logged off");
		}
		void Application_Error(object sender, EventArgs e)
		{
			// Code that runs when an unhandled error occurs
			DBLogger l = new DBLogger();
			l.LogInformationMessage("User logged off");
		}

		private void Session_Start(object sender, EventArgs e)
		{
			// Code that runs when a new session is started
		}

		private void Session_End(object sender, EventArgs e)
		{
			// Code that runs when a session ends. 
			// Note: The Session_End event is raised only when the sessionstate mode
			// is set to InProc in the Web.config file. If session mode is set to StateServer 
			// or SQLServer, the event is not raised.
			Globals.ReleaseItemsByCurrentUser();
			DBLogger l = new DBLogger();
			l.LogInformationMessage("User logged off");
		}
		private void Application_BeginRequest(object sender, EventArgs e)
		{
			// Each step has its own try so a failure adding the header still lets the report
			// rewrite run.
			try
			{
				HttpContext.Current.Response.AddHeader("x-frame-options", "DENY");
			}
			catch (Exception ex)
			{
				DBLogger d = new DBLogger();
				d.LogErrorMessage(ex, "Unable to deny x-frame-options");
			}
			try
			{
				if (Globals.Item25ReturnMode)
				{
					string pathQ = HttpContext.Current.Request.Url.PathAndQuery;
					string urlQ = HttpContext.Current.Request.Url.ToString().ToLower();
					// The path test is case-sensitive while the "iteration" test runs on the
					// lowercased full URL, so any existing iteration parameter in any case skips
					// the rewrite.
					if (pathQ.StartsWith(@"/Reserved.ReportViewerWebControl.axd") && (!urlQ.Contains("iteration")))
					{
						object streamObj = HttpContext.Current.Request.QueryString["ResourceStreamId"];
						// Returning here ends only this method; the frame header has already been
						// added above.
						if (streamObj == null) { return; }
						if (streamObj.ToString().Equals("blank.gif", StringComparison.InvariantCultureIgnoreCase))
						{
							// The query string is non-empty here because it holds
							// ResourceStreamId, so appending with "&" keeps it well formed, e.g.
							// "...axd?ResourceStreamId=blank.gif" becomes
							// "...axd?ResourceStreamId=blank.gif&IterationId=0".
							Context.RewritePath(HttpContext.Current.Request.Url.PathAndQuery + "&IterationId=0");
						}
					}

				}

			}
			catch (Exception ex)
			{
				DBLogger d = new DBLogger();
				d.LogErrorMessage(ex, "Unable to add IterationId to report");
			}
		}

		#endregion

	}
}
