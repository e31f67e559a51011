using System;

namespace x9View
{
    /// <summary>
    /// Byte order of the 4-byte record length that precedes each record of an X9 image stream.
    /// </summary>
    public enum ByteOrder
    {
        Intel,
        Motorola,
        LittleEndian = Intel,
        BigEndian = Motorola
    }

    /// <summary>
    /// Character set of the text fields. Binary fields (image data, signatures) are kept as they are.
    /// </summary>
    public enum CodePage
    {
        ASCII,
        EBCDIC
    }

    public static class File_Types
    {
        /// <summary>
        /// Image: records with a 4-byte length word (X9.37 "937"). FRB: the records back to back
        /// with no length word ("936"). Csv: one record per line, one quoted cell per field.
        /// </summary>
        public enum x9StreamType
        {
            Image,
            FRB,
            Csv
        }

        public enum x9StreamOptions
        {
            Default
        }
    }

    public enum ErrorLevel
    {
        NoError,
        Warning,
        Error
    }

    /// <summary>
    /// The weight an FRB analysis gives a finding: a reject fails the file, thresholds count up.
    /// </summary>
    public enum FRB_Weight
    {
        None,
        THRESHOLD,
        REJECT,
        Threat = THRESHOLD,
        Reject = REJECT
    }

    public delegate void ProgressCallback(int percentComplete, int recordsProcessed, object userContext, out bool doCancel);

    /// <summary>
    /// Passed through to the progress callback of one pass; it remembers whether the pass was cancelled.
    /// </summary>
    public class UserContext
    {
        public bool Cancelled { get; internal set; }
        public int Calls { get; internal set; }

        public void Reset()
        {
            Cancelled = false;
            Calls = 0;
        }

        /// <summary>
        /// Reports progress every 100 records and at the end; returns true when the callback cancels.
        /// </summary>
        internal bool Report(ProgressCallback progress, int done, int total)
        {
            if (progress == null || Cancelled || (done % 100 != 0 && done != total)) return Cancelled;
            bool cancel;
            Calls++;
            progress(total == 0 ? 100 : (int)(100L * done / total), done, this, out cancel);
            Cancelled = cancel;
            return cancel;
        }
    }

    public delegate void LogEventHandler(object sender, LogEvent e);

    public class LogEvent : EventArgs
    {
        public AnalyzeLogItem logItem;

        public LogEvent(AnalyzeLogItem item)
        {
            logItem = item;
        }
    }
}
