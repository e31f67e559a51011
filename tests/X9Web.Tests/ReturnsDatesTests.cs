/*
 * Posts day 32 as the low date of the returns date search. The test expects an invalid-date
 * message and no listing, since 240.50, item 9201's amount, must not appear.
 */
using System.Collections.Generic;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>The returns search by date (return file 9201 of ReturnsSite).</summary>
    public class ReturnsDatesTests : IClassFixture<ReturnsSite>
    {
        [Fact]
        public void SearchWithAMistypedDateSaysSoInsteadOfListingEveryItem()
        {
            var w = ReturnsSite.Admin();
            w.Open("AMP/X9FindReturn.aspx");
            w.PostBack("AMP/X9FindReturn.aspx", null, new Dictionary<string, string>
            {
                { w.Name("txtFindDateLow"), "12/32/2026" }, { w.Name("btnFindDate"), "Find" }
            });
            Assert.Contains("The low date is not a valid date", w.Text);
            Assert.DoesNotContain("240.50", w.Text);
        }
    }
}
