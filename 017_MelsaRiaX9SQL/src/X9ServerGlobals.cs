namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Interface to global services for X9 Server
    /// </summary>
    public static class X9ServerGlobals
    {
        /// <summary>
        /// Is the accounting service running?
        /// </summary>
        public static bool IsAccountingServiceRunning { get { return true; } }

        /// <summary>
        /// Always null, so LoadBusinessDays throws as soon as EnableSOA is on, and no days get
        /// filled in.
        /// </summary>
        public static AccountingServicesWithRetry AccountingService { get { return null; } }
        public static string AccountingServiceConfig { get; private set; }
    }
}
