/*
 * Routes trace output into a Logger created with subject "Trace", turning each Write and WriteLine
 * into a Techy entry that passes through its usual repeat suppression.
 */
using ElroRia.Data;
using System.Diagnostics;

namespace ElroRia.Data
{
    public class LoggerTraceListener : TraceListener
    {
        private readonly Logger _logger = new Logger { Subject = "Trace" };

        public override void Write(string message) => _logger.LogTechyMessage(message);

        public override void WriteLine(string message) => _logger.LogTechyMessage(message);
    }
}
