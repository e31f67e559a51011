/*
 * Posts two choices from the reports page's range list and reads the PDF that the page returns
 * embedded in its HTML. Each time, it checks the "From … to …" header written in US month/day
 * order. For Last Month it also checks the company name setting.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using UglyToad.PdfPig;
using Xunit;

namespace X9Web.Tests
{
    public class ReportDatesTests
    {
        [Fact]
        public void ReportsPageHeaderShowsTheRangeChosenOnAPostBack()
        {
            var w = new WebSite("X9DOMAIN\\admin", "admin");
            w.Open("AMP/X9Reports.aspx");
            var range = w.Name("ddlRange");
            // Both expected dates are formatted with en-US, so the test expects US M/d/yyyy text
            // whatever culture the test machine uses.
            var us = CultureInfo.GetCultureInfo("en-US");
            w.PostBack("AMP/X9Reports.aspx", range, new Dictionary<string, string> { { range, "Last Month" } });

            // The PDF comes inline as a data URI, and the group captures the base64 text up to the
            // closing quote of that attribute.
            var pdf = Convert.FromBase64String(Regex.Match(w.Html, "data:application/pdf;base64,([^\"]+)").Groups[1].Value);
            using (var doc = PdfDocument.Open(pdf))
            {
                // All pages' text is joined, so the header is found whichever page carries it.
                var text = string.Concat(doc.GetPages().Select(p => p.Text));
                // This is the first day of the previous month, and adding a month and subtracting
                // a day gives its last day. For example, on 15 March in a non-leap year the
                // expected text is From 2/1/… to 2/28/… .
                var first = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(-1);
                Assert.Contains("From " + first.ToString("M/d/yyyy", us) + " to " + first.AddMonths(1).AddDays(-1).ToString("M/d/yyyy", us), text);
                Assert.Contains(WebSite.AppSetting("CompanyName"), text);
            }
            // "All To Date" replaces that range with ten years back to today
            w.PostBack("AMP/X9Reports.aspx", range, new Dictionary<string, string> { { range, "AllToDate" } });
            // The second postback has its own page HTML, so the PDF is read again from the new
            // response.
            pdf = Convert.FromBase64String(Regex.Match(w.Html, "data:application/pdf;base64,([^\"]+)").Groups[1].Value);
            using (var doc = PdfDocument.Open(pdf))
                Assert.Contains("From " + DateTime.Today.AddYears(-10).ToString("M/d/yyyy", us) + " to " + DateTime.Today.ToString("M/d/yyyy", us),
                                string.Concat(doc.GetPages().Select(p => p.Text)));
        }
    }
}
