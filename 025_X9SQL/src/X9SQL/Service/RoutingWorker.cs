/*
 * Runs one item-routing pass per DoWork call through X9Routing. The pass runs only when no
 * maintenance is running, the accounting service is up whenever SOA is enabled, and business-date
 * information is available. Any error clears all cached connection info and is then logged.
 */
using System;

using MelsaRia.X9SQL;
using MelsaRia.X9SQL.Maintain;

namespace X9SQL.Service
{
    internal class RoutingWorker : BaseThreadWorker
    {
        public string LastErrorMessage = "";

        public RoutingWorker()
        {
            m_Log = new DBLogger("Routing Worker");
        }

        #region Properties

        public string ErrorMessage
        {
            get { return LastErrorMessage; }
        }

        #endregion

        protected override bool DoIdleWork()
        {
            return true;
        }

        #region IThreadWorker Members

        protected override bool DoWork()
        {
            bool retVal = false;

            try
            {
                if (X9Maintain.IsDoingMaintenance())
                {
                    return false;
                }

                if (X9Settings.EnableSOA && !X9ServerGlobals.IsAccountingServiceRunning)
                {
                    return false;
                }

                try
                {
                    // A null business date is logged and skips the pass; an exception here skips
                    // it without logging.
                    if (X9Calendar.GetBusinessDate(DateTime.Now, 0) == null)
                    {
                        m_Log.LogErrorMessage("Unable to route items because business day information is unavailable");
                        return false;
                    }
                }
                catch
                {
                    return false;
                }

                // A positive file ID is a one-time request. Its items move to the exception
                // subqueue, and the setting is reset to -1 so later passes skip this step.
                if (X9Settings.FileIDtoMoveRoutingItemsToException > 0)
                {
                    X9Maintain.MoveItemsToExceptionSubqueue(X9Settings.FileIDtoMoveRoutingItemsToException);
                    X9Settings.FileIDtoMoveRoutingItemsToException = -1;
                }

                // The pass result is returned as is, and the pass uses the configured number of
                // routing threads.
                retVal = new X9Routing().DoRoutingWork(m_Log, ServiceSettings.m_nItemRoutingThreads);
            }
            catch (Exception ex)
            {
                ConnectionInfo.ClearAll();
                m_Log.LogErrorMessage(ex);
            }

            return retVal;
        }

        #endregion IThreadWorker Members
    }
}
