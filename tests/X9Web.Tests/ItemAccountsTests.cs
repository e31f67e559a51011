using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using MelsaRia.X9SQL;
using Xunit;

namespace X9Web.Tests
{
    /// <summary>
    /// Job 7 on the item page (return item 9201 of ReturnsSite, Unmatched queue): an account added in the accounts
    /// panel goes through the WCF service (AddItemAccount, which looks the account up in the accounting SOA stand-in)
    /// and is stored; a review action from the actions list goes through DoActionItem and moves the item.
    /// </summary>
    public class ItemAccountsTests : IClassFixture<ReturnsSite>
    {
        [Fact]
        public void AccountAddedIsStoredAndAssignActionMovesTheItem()
        {
            WithSoaStandIn(() =>
            {
                const string page = "AMP/X9BusinessQueueItem.aspx?itemId=0&returnItemId=9201&creditItemId=0&CLID=9201&itemCategoryId=2&subQueueId=11";
                var w = ReturnsSite.Admin();
                w.Open(page);
                w.PostBack(page, null, new Dictionary<string, string> { { w.Name("ucItemAccounts$ucAjaxCollapsiblePanel$btnShowContent"), "Show" } });
                w.PostBack(page, w.LinkTarget("lnkEdit"));
                w.PostBack(page, w.LinkTarget("lnkAddAccount"));
                w.PostBack(page, null, new Dictionary<string, string>
                {
                    { w.Name("cmbAccountNumber"), "1234567890" }, { w.Name("hdnAccountType"), "DDA" },
                    { w.Name("txtDebitAmount"), "240.50" }, { w.Name("ucItemAccounts$ucAjaxCollapsiblePanel$ctl03$btnSave"), "Save" }
                });
                Assert.Equal(240.50m, Convert.ToDecimal(WebSite.Scalar("SELECT DebitAmount FROM _ItemAccount WHERE ReturnItemID = 9201 AND AccountNum = '1234567890'")));

                w.PostBack(page, null, new Dictionary<string, string>
                {
                    { w.Name("ddlActions"), "Assign - Research" }, { w.Name("btnSubmitAction"), "Submit" }
                });
                Assert.Equal(6, Convert.ToInt32(WebSite.Scalar("SELECT ItemCategoryID FROM _X937_31_ReturnItem WHERE ReturnItemID = 9201")));
            });
        }

        /// <summary>Runs the test's steps with the site's WCF service looking accounts up in an SOA stand-in of its own.</summary>
        internal static void WithSoaStandIn(Action steps)
        {
            var repo = Path.GetFullPath(Path.Combine(WebSite.SiteFolder, "..", ".."));
            var l = new TcpListener(System.Net.IPAddress.Loopback, 0);
            l.Start();
            var port = ((System.Net.IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            var soa = Process.Start(new ProcessStartInfo("dotnet", $"\"{Path.Combine(repo, "stubs", "SOA", "bin", "Release", "SOA.dll")}\" --port={port}") { UseShellExecute = false, RedirectStandardOutput = true });
            soa.StandardOutput.ReadLine(); // "SOA stand-in on ..." once it listens
            var config = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "soa-web.config");
            File.WriteAllText(config, $"<configuration><appSettings><add key=\"SOAUrl\" value=\"http://127.0.0.1:{port}/soa\" /></appSettings></configuration>");
            var (oldConfig, oldRunning) = (X9ServerGlobals.AccountingServiceConfig, X9ServerGlobals.IsAccountingServiceRunning);
            X9ServerGlobals.AccountingServiceConfig = config;
            X9Settings.EnableSOA = true;
            X9ServerGlobals.IsAccountingServiceRunning = true;
            try
            {
                steps();
            }
            finally
            {
                X9Settings.EnableSOA = false;
                (X9ServerGlobals.AccountingServiceConfig, X9ServerGlobals.IsAccountingServiceRunning) = (oldConfig, oldRunning);
                typeof(X9ServerGlobals).GetField("m_AccountingService", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).SetValue(null, null); // the other tests' service has no SOA
                soa.Kill();
            }
        }
    }
}
