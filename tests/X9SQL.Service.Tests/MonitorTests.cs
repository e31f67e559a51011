using System;
using System.IO;
using MelsaRia.X9SQL;
using Xunit;

namespace X9SQL.Service.Tests
{
    public class MonitorTests
    {
        /// <summary>S12: the log monitor finds an error in the activity log and e-mails it.</summary>
        [Fact]
        public void LogMonitorMailsAnError()
        {
            Service.Setup(ESystemMode.X9Returns_InForwards_OutReturns);
            string error = "S12 error " + Guid.NewGuid();
            new DBLogger("Test").LogErrorMessage(error);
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
    }
}
