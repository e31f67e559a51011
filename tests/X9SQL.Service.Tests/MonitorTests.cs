using System;
using System.IO;
using MelsaRia.X9SQL;
using Xunit;

namespace X9SQL.Service.Tests
{
    public class MonitorTests
    {
        /// <summary>The log monitor finds an error in the activity log and e-mails it.</summary>
        [Fact]
        public void LogMonitorMailsAnError()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            string error = "S12 error " + Guid.NewGuid();
            new DBLogger("Test").LogErrorMessage(error);
            System.Threading.Thread.Sleep(1100); // the monitor reads up to now, to the second
            using (var sink = new SmtpSink())
            {
                object monitor = Service.Create("LogMonitor");
                monitor.GetType().GetProperty("LookBackMinutes").SetValue(monitor, 5);
                Service.Call(monitor, "Start", Path.Combine(X9Settings.ConfigDir, "LogMonitorMessages.xml"), new AMCLogger(), X9Settings.WorkFolder);
                ElroRia.Data.LogMonitorBase.IsActive = true;
                Service.Call(monitor, "LogMonitorTimer_Elapsed", null, null);
                Assert.True(sink.Message.Wait(30000));
                Assert.Contains("Log Monitor Found", sink.Message.Result);
            }
        }

        /// <summary>
        /// The daily purge's log step removes log rows older than the days to keep (its other steps would purge the
        /// calendar and ICL files the other test assemblies on this database rely on).
        /// </summary>
        [Fact]
        public void PurgeRemovesAgedRows()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            string aged = "S10 aged " + Guid.NewGuid(), fresh = "S10 fresh " + Guid.NewGuid();
            new DBLogger("Test").LogErrorMessage(aged);
            new DBLogger("Test").LogErrorMessage(fresh);
            Service.Scalar("UPDATE _DBLog SET LogDateTime = @p0 WHERE Message = @p1", DateTime.Now.AddDays(-40), aged);
            MelsaRia.X9SQL.Maintain.X9Maintain.PurgeLog(ServiceSettings.PurgeOptions);
            Assert.False(Service.Logged(aged, new DateTime(2000, 1, 1)));
            Assert.True(Service.Logged(fresh, new DateTime(2000, 1, 1)));
        }
    }
}
