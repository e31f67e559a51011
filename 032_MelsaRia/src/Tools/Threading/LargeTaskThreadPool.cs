/*
 * A worker pool that runs delegates from one FIFO queue. The queue object is also the lock and the
 * monitor for all shared state, including the busy count and the stop flag. Start creates the
 * worker threads. Enqueue adds a task and wakes the workers. Wait blocks until the queue is empty
 * and no task is running. Stop clears the pending tasks and joins every worker. Each state change
 * pulses the monitor, so Work and Wait re-check their conditions whenever something changes.
 */
using System.Collections.Generic;
using System.Threading;

namespace MelsaRia.Tools.Threading
{
    public delegate void ThreadPoolDelegate(object o);

    /// <summary>
    /// A fixed number of worker threads that run queued tasks in the order they were queued.
    /// </summary>
    public class LargeTaskThreadPool
    {
        private readonly Queue<KeyValuePair<ThreadPoolDelegate, object>> m_Tasks = new Queue<KeyValuePair<ThreadPoolDelegate, object>>();
        private readonly List<Thread> m_Threads = new List<Thread>();
        /// <summary>
        /// The number of tasks dequeued but not yet finished. It is changed only under the m_Tasks
        /// lock.
        /// </summary>
        private int m_Busy;
        private bool m_Stopping;

        public void Start(int nThreads)
        {
            Start(nThreads, "Thread");
        }

        public void Start(int nThreads, string sThreadName)
        {
            for (int i = 0; i < nThreads; i++)
            {
                // Threads are named from the prefix plus their index, for example "Thread0" and
                // "Thread1". Background threads do not keep the process alive.
                var thread = new Thread(Work) { Name = sThreadName + i, IsBackground = true };
                m_Threads.Add(thread);
                thread.Start();
            }
        }

        public void Enqueue(ThreadPoolDelegate callback, object o)
        {
            lock (m_Tasks)
            {
                m_Tasks.Enqueue(new KeyValuePair<ThreadPoolDelegate, object>(callback, o));
                // PulseAll, not Pulse, because both idle workers and Wait callers sleep on the
                // same monitor.
                Monitor.PulseAll(m_Tasks);
            }
        }

        /// <summary>
        /// Waits until every queued task has run.
        /// </summary>
        public void Wait()
        {
            lock (m_Tasks)
            {
                // The loop re-checks both counts after every wake-up, because a pulse can come
                // from any enqueue or finished task.
                while (m_Tasks.Count > 0 || m_Busy > 0)
                    Monitor.Wait(m_Tasks);
            }
        }

        /// <summary>
        /// Lets the running tasks finish, drops those not started and ends the threads.
        /// </summary>
        public void Stop()
        {
            lock (m_Tasks)
            {
                m_Stopping = true;
                m_Tasks.Clear();
                Monitor.PulseAll(m_Tasks);
            }
            // The join happens outside the lock. A worker finishing a task must take the lock to
            // lower m_Busy, so joining while holding it would deadlock.
            foreach (var thread in m_Threads)
                thread.Join();
            m_Threads.Clear();
        }

        private void Work()
        {
            while (true)
            {
                KeyValuePair<ThreadPoolDelegate, object> task;
                lock (m_Tasks)
                {
                    while (m_Tasks.Count == 0 && !m_Stopping)
                        Monitor.Wait(m_Tasks);
                    // Stopping is checked after waking, so a worker exits even if tasks arrived
                    // after Stop cleared the queue.
                    if (m_Stopping)
                        return;
                    task = m_Tasks.Dequeue();
                    // m_Busy is raised under the same lock as the dequeue. Wait therefore never
                    // sees an empty queue and zero busy while a task is between the two.
                    m_Busy++;
                }
                try
                {
                    task.Key(task.Value);
                }
                finally
                {
                    // The finally block lowers m_Busy even when the callback throws, so Wait is
                    // not left waiting on a raised counter.
                    lock (m_Tasks)
                    {
                        m_Busy--;
                        Monitor.PulseAll(m_Tasks);
                    }
                }
            }
        }
    }
}
