/*
 * Generic base for a worker that passes tasks of type T through a database-backed queue as XML
 * elements. TaskSend turns a task into an element with OnGetElement and enqueues it on
 * TaskQueueType. DoWork receives one element from the same queue, rebuilds the task with
 * OnGetTask, and runs OnDoTaskWork, retrying only while the database reports busy. The three On
 * hooks throw unless overridden. DoWork returns true when a task ran or was dropped as malformed,
 * and false when nothing was received, a receive failed, or the work failed.
 */
using System;
using System.Xml.Linq;

namespace MelsaRia.X9SQL.Tasks
{
    public abstract class BaseTaskWorker<T> : BaseThreadWorker
    {
        /// <summary>
        /// Default: 10
        /// </summary>
        public int NumberOfRetries { get; set; }

        /// <summary>
        /// Default: 20000 (20s)
        /// </summary>
        public int WaitBetweenRetriesMs { get; set; }

        protected EQueueType TaskQueueType { get; set; }

        protected string WorkerName { get; set; }
        protected string TaskDescription { get; set; }

        public BaseTaskWorker()
        {
            NumberOfRetries = 10;
            WaitBetweenRetriesMs = 20000;
        }

        /// <summary>
        /// DoWork ignores the bool this returns; a task counts as done when the call does not
        /// throw.
        /// </summary>
        protected virtual bool OnDoTaskWork(T Task) { throw (new Exception("Must override OnDoTaskWork")); }

        protected virtual T OnGetTask(XElement x) { throw (new Exception("Must override OnGetTask")); }

        protected virtual XElement OnGetElement(T Task)  {  throw (new Exception("Must override OnGetElement"));  }

        /// <summary>
        /// Starts at DateTime.MinValue, so the first DoWork call always clears the log subject and
        /// resets the pulse.
        /// </summary>
        private DateTime m_PulseTime;
        protected string m_strStats = "";

        public string m_strErrorMessage = "";

        /// <summary>
        /// Any exception from OnGetElement or the enqueue is logged and gives false; the send is
        /// not retried.
        /// </summary>
        public bool TaskSend(T t)
        {
            bool bRet = true;
            try
            {
                //then the the queue element
                XElement xElem = OnGetElement(t);
                X9TaskQueue.TaskSend(DBConnection, xElem, TaskQueueType);
            }
            catch (Exception ex)
            {
                bRet = false;
                m_Log.LogErrorMessage(ex);
            }
            return bRet;
        }

        protected override bool DoWork()
        {
            bool bRet = false;
            //update subject every 10 seconds to indicate service alive
            TimeSpan ts = DateTime.Now - m_PulseTime;
            // If the last pulse was at 12:00:00.000, a call at 12:00:09.999 skips this block and a
            // call at 12:00:10.000 clears the subject.
            if (ts.TotalMilliseconds >= 10000)
            {
                m_Log.Subject = "";
                m_PulseTime = DateTime.Now;
            }

            string item = "";
            XElement xElem = null;

            try
            {
                try
                {
                    xElem = X9TaskQueue.TaskReceive(DBConnection, TaskQueueType);
                }
                catch (Exception e)
                {
                    // A busy database on receive returns false without logging, so that poll is
                    // simply skipped.
                    if (!DBHelper.DatabaseIsBusy(e))
                        m_Log.LogErrorMessage(e, $"Error receiving {TaskDescription}.");
                    return false;
                }
                if (xElem == null)
                {
                    // An empty queue yields null here, and DoWork reports no work done.
                    return false;
                }

                T task;
                try
                {
                    task = OnGetTask(xElem);
                    m_Log.FileID = BaseTask.GetFileID(xElem);
                }
                catch
                {
                    m_Log.LogWarningMessage($"Xml for task is not formatted correctly. {xElem}");
                    // A bad element returns true without running the task, so this code does not
                    // retry it.
                    return true;
                }

                // With the defaults this makes up to 10 attempts and 9 sleeps of 20000 ms, waiting
                // at most 180 s. If NumberOfRetries is 0 or less, the task never runs and DoWork
                // returns false.
                for (int i = 0; i < NumberOfRetries; i++)
                {
                    try
                    {
                        this.OnDoTaskWork(task);
                        bRet = true;
                        break;
                    }
                    catch (Exception e)
                    {
                        if (DBHelper.DatabaseIsBusy(e))
                        {
                            // On the final busy failure the exception goes to the outer catch
                            // instead of sleeping again.
                            if (i >= NumberOfRetries - 1)
                                throw;
                            m_Log.LogTechyMessage($"Database is busy. Attempt {i + 1} failed for {item}.  Trying again in {WaitBetweenRetriesMs}ms...");
                            System.Threading.Thread.Sleep(WaitBetweenRetriesMs);
                        }
                        else
                            throw;
                    }
                }
            }
            catch (Exception ex)
            {
                // Failed work lands here. The XML is logged when an element was received,
                // ConnectionInfo is cleared, and bRet stays false.
                string xElemString = xElem == null ? "" : xElem.ToString();
                // If any connection info is retrieved via CPL it shouldn't be retained
                ConnectionInfo.ClearAll();
                m_Log.LogErrorMessage(ex, $"Error with {TaskDescription}. XML {xElemString}");
            }
            return bRet;
        }
    }
}
