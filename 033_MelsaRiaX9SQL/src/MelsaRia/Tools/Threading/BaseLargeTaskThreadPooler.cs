using System;
using System.Collections.Generic;
using System.Threading;
using System.Data.SqlClient;

namespace MelsaRia.Tools.Threading
{
    /// <summary>
    /// this class uses the LargeTaskThreadPool class to queue one [manageable and can be rather large] task. The base object can then
    /// Queue small task that uses the thread pool. In effect, the base can create an arbitrary large number of 
    /// subtasks. If the results of the subtasks are important then an optional ManualResetEvent object can be passed
    /// to the callback and passed back when the BaseLargeTaskThreadPooler object is completed. Otherwise, this derived object
    /// will wait until all threads are done.
    /// </summary>
    public class BaseLargeTaskThreadPooler :  IDisposable
    {
        private LargeTaskThreadPool m_ThreadPool ;
        protected bool Enqueue(ThreadPoolDelegate callback, object o)
        {
            // Start must run first; before it m_ThreadPool is null. The result is always true.
            m_ThreadPool.Enqueue(callback, o);
            return true;
        }
        protected bool QueueTask(ThreadPoolDelegate callback, object o)
        {
            return Enqueue(callback, o);
        }
        public void Start(int nThreads, string sThreadName)
        {
            // Only the first Start creates the pool. Later calls are ignored, even with a
            // different nThreads.
            if(m_ThreadPool == null)
            {
                m_ThreadPool = new LargeTaskThreadPool(); 
                m_ThreadPool.Start(nThreads);
            }
        }
        public void Start(int nThreads)
        {
            Start(nThreads, "Thread");
        }

        public void Wait()
        {
            m_ThreadPool.Wait();
        }
        /// <summary>
        /// Safe to call before Start; the pool is stopped only if it was created.
        /// </summary>
        public void Dispose()
        {
            if(m_ThreadPool != null)
            {
                m_ThreadPool.Stop();
            }
        }
    }

}
