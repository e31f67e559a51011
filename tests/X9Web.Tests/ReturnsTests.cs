using System.Collections.Generic;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// Return-deposit jobs over HTTP (return file 9201 of ReturnsSite): the home page's queue counts lead to the
    /// business queue, the returns search, and the work on one item.
    /// </summary>
    public class ReturnsTests : IClassFixture<ReturnsSite>
    {
        [Fact]
        public void BusinessQueueListsTheItemsOfItsSubQueue()
        {
            var w = ReturnsSite.Admin();
            w.Open("AMP/X9ReturnDeposits.aspx");
            Assert.Contains("CL9201", w.Text);
            w.PostBack("AMP/X9ReturnDeposits.aspx", w.LinkTarget("hylItemCategory", "2"));
            Assert.Contains("/AMP/X9BusinessQueue.aspx?BrowseLevel=", w.Location);
            w.Open(w.Location);
            Assert.Contains("Waiting Review", w.Text);
            Assert.Contains("240.50", w.Text);
            Assert.Contains("60.25", w.Text);
        }

        private static WebSite FindAmount(string low, string high)
        {
            var w = ReturnsSite.Admin();
            w.Open("AMP/X9FindReturn.aspx");
            w.PostBack("AMP/X9FindReturn.aspx", null, new Dictionary<string, string>
            {
                { w.Name("txtFindAmountLow"), low }, { w.Name("txtFindAmountHigh"), high }, { w.Name("btnFindAmount"), "Find" }
            });
            return w;
        }

        [Fact]
        public void SearchByAmountFindsTheItem()
        {
            var w = FindAmount("240.50", "240.50");
            Assert.Contains("240.50", w.Text);
            Assert.DoesNotContain("60.25", w.Text);
        }

        [Fact]
        public void SearchWithoutAValueGivesTheValidationMessage()
        {
            var w = FindAmount(" ", "");
            Assert.Contains("At least one search field is required", w.Text);
        }
    

        [Fact]
        public void InformationNoteAddedToAnItemIsStored()
        {
            const string page = "AMP/X9BusinessQueueItem.aspx?itemId=0&returnItemId=9202&creditItemId=0&CLID=9201&itemCategoryId=2&subQueueId=3";
            var w = ReturnsSite.Admin();
            w.Open(page);
            w.PostBack(page, null, new Dictionary<string, string> { { w.Name("ucItemInformationNotes$ucAjaxCollapsiblePanel$btnShowContent"), "Show" } });
            w.PostBack(page, null, new Dictionary<string, string>
            {
                { w.Name("txtInformationNote"), "Called the payee" }, { w.Name("btnAddInformationNote"), "Add" }
            });
            Assert.Equal(1L, System.Convert.ToInt64(WebSite.Scalar("SELECT COUNT(*) FROM _ItemNote WHERE ReturnItemID = 9202 AND Note = @p0", "Called the payee")));
        }
    }
}
