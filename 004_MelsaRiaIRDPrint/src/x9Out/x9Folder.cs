using System;

namespace MelsaRia.IRDPrint.x9Out
{
    /// <summary>
    /// The folders the print library works in, shared by every formatter and device in the process.
    /// </summary>
    public static class x9Folder
    {
        public static string WorkDirectory { get; set; }

        public static string LogDirectory { get; set; }

        /// <summary>
        /// The program's own folder, where void.tif lies.
        /// </summary>
        public static string CurrentDirectory
        {
            get { return AppDomain.CurrentDomain.BaseDirectory; }
        }
    }
}
