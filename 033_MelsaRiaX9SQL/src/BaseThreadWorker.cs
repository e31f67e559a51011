/*
 * Runs a set of background threads that each loop on the subclass's DoWork until Stop is called.
 * When DoWork reports nothing done, the thread runs DoIdleWork and sleeps IdleWaitMs; otherwise it
 * forces a collection and pauses 100 ms. Exceptions are logged and the loop keeps going. Set
 * DBConnection before Start, which copies it into the logger.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace MelsaRia.X9SQL
{
    public abstract class BaseThreadWorker : IDisposable
    {
        private List<Thread> m_Threads;
        /// <summary>
        /// Written by Stop and read by each thread only at the top of a pass, so a DoWork call
        /// already running finishes first.
        /// </summary>
        private bool m_bStop;

        protected abstract bool DoWork();
        protected abstract bool DoIdleWork();

        public string DBConnection { get; set; }
        public int IdleWaitMs { get; set; }

        protected int ThreadCount
        {
            get
            {
                if (m_Threads != null)
                    return m_Threads.Count;
                return 0;
            }
        }

        protected DBLogger m_Log = new DBLogger();
        public BaseThreadWorker()
        {
            IdleWaitMs = 2000;
        }
        public void Start(int nThreads)
        {
            m_Log.DBConnection = DBConnection;

            m_Threads = new List<Thread>();
            // Cleared here so a stopped worker can be started again with a new thread list.
            m_bStop = false;

            for (var i = 0; i < nThreads; i++)
            {
                var thread = new System.Threading.Thread(MainLoop);
                thread.Name = string.Format("AmpThread{0}", i + 1);
                thread.Start();

                m_Threads.Add(thread);
            }
        }

        public void Stop()
        {
            m_bStop = true;
            if (m_Threads == null)
                return;
            for (var i = 0; i < m_Threads.Count; i++)
            {
                // Join can wait up to IdleWaitMs while a thread sleeps.
                if (m_Threads[i].IsAlive)
                    m_Threads[i].Join();
            }
        }

        private void MainLoop()
        {
            while (true)
            {
                try
                {
                    if (m_bStop)
                        break;

                    if (!DoWork())
                    {
                        DoIdleWork();
                        Thread.Sleep(IdleWaitMs);
                    }
                    else
                    {
                        GC.Collect();   // Necessary to CallRemd for each item (It took forever on 6 CPLs when this was not here)
                        Thread.Sleep(100);
                    }
                }
                catch (Exception e)
                {
                    m_Log.LogErrorMessage(e);
                }
            }
        }

        public void Dispose()
        {
            Stop();
        }
    }
}
