/*
 * Holds optional row number and sequence values plus user and batch names, and the names start as
 * empty strings rather than null.
 */
using System;

namespace ElroRia.Data.Models
{
    public class LogEntryContext
    {
        public Nullable<int> RowNumber { get; set; }
        public string UserName { get; set; }
        public string BatchName { get; set; }
        public Nullable<long> Sequence { get; set; }

        public LogEntryContext()
        {
            UserName = String.Empty;
            BatchName = String.Empty;
        }
    }
}
