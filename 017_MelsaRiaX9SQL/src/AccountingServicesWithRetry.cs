using System;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Use <see cref="X9ServerGlobals.AccountingService"/> to obtain the accounting service.
    /// </summary>
    public class AccountingServicesWithRetry
    {
        public bool? IsBusinessDay(DateTime dt)
        {
            // Every date is reported as a business day.
            return true;
        }
    }
}
