using System.Threading;

namespace MelsaRia.Tools.Threading
{
    /// <summary>
    /// this base object has a ManualResetEvent and an object that has a count. The trick is to 
    /// have all the threads trigger the event for completion. The object needs to be a blocking
    /// count property.
    /// </summary>
    public abstract class BaseSmallTaskObject
    {
        public int ResetEventIndex { get; set; }
        public ManualResetEvent mre { get; set; }
        /// <summary>
        /// Despite the name, this sets mre and releases anything waiting on it. mre must be
        /// assigned first, and it stays signaled until reset.
        /// </summary>
        public void ResetEvent()
        {
            mre.Set();
        }
    }

}
