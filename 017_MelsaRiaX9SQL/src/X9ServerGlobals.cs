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
        public static bool IsAccountingServiceRunning { get; set; } = true;

        /// <summary>
        /// Created on first use from AccountingServiceConfig; null while EnableSOA is off.
        /// </summary>
        public static AccountingServicesWithRetry AccountingService
        {
            get
            {
                if (m_AccountingService == null && X9Settings.EnableSOA)
                    m_AccountingService = new AccountingServicesWithRetry(AccountingServiceConfig);
                return m_AccountingService;
            }
        }
        private static AccountingServicesWithRetry m_AccountingService;
        public static string AccountingServiceConfig { get; set; }
    }
}
