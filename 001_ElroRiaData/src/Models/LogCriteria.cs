/*
 * Holds filter and paging values over log entries: an optional date range, paging settings, log
 * and audit type lists, a sequence, a batch name and a message fragment.
 */
using System;
using System.Collections.Generic;

namespace ElroRia.Data.Models
{
    public class LogCriteria
    {
        public DateTime? StartDateTime { get; set; }
        public DateTime? EndDateTime { get; set; }
        public int? StartRow { get; set; }
        public int? PageSize { get; set; }
        public List<LogType> LogTypeList { get; set; }
        public List<AuditType> AuditTypeList { get; set; }
        public long? Sequence { get; set; }
        public bool MoreDetail { get; set; }
        public string BatchName { get; set; }
        public string MessagePiece { get; set; }
        public LogCriteria()
        {
            // A new object asks for rows starting at 1 with a page size of 50, and the type lists
            // start empty rather than null.
            StartRow = 1;
            PageSize = 50;
            LogTypeList = new List<LogType>();
            AuditTypeList = new List<AuditType>();
            MoreDetail = false;
        }
    }
}
