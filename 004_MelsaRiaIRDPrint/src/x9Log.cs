using System;
using MelsaRia.IRDPrint.x9Out;
using MelsaRia.Tools;

namespace MelsaRia.IRDPrint
{
    /// <summary>
    /// The print library's log: dated log files in x9Folder.LogDirectory (the system temp folder
    /// until a work directory is set).
    /// </summary>
    public static class x9Log
    {
        private static FileLogger Logger
        {
            get { return new FileLogger(x9Folder.LogDirectory ?? System.IO.Path.GetTempPath(), "IRDPrint"); }
        }

        public static void LogInformationMessage(string message)
        {
            Logger.LogInformationMessage(message);
        }

        public static void LogErrorMessage(string message)
        {
            Logger.LogErrorMessage(message);
        }

        public static void LogErrorMessage(Exception ex, string message)
        {
            Logger.LogErrorMessage(ex, message);
        }
    }

    /// <summary>
    /// Trace lines of the renderer and its outputs.
    /// </summary>
    public static class x9Trace
    {
        public static void WriteLine(string message)
        {
            System.Diagnostics.Trace.WriteLine(message);
        }

        public static void WriteLine(Exception ex)
        {
            System.Diagnostics.Trace.WriteLine(ex.ToString());
        }
    }

    /// <summary>
    /// A font handed to an output; x9GDI takes it and draws nothing.
    /// </summary>
    public class x9Font
    {
    }
}
