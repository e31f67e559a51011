/*
 * Serializable filter settings for a set of batches: a Top or Bottom location, the section codes,
 * batch types and statuses to include, a sort order, a collapsed flag and a maximum batch count.
 * Each list starts empty rather than null, and the defaults are Hold_Status sorting, collapsed,
 * and at most 50 batches.
 */
using System;
using System.Collections.Generic;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    [Serializable]
    public class BatchFilter
    {
        public enum FilterLocationType
        {
            Top,
            Bottom
        }

        public FilterLocationType FilterLocation { get; set; }

        public List<string> SectionCodes { get; set; } = new List<string>();

        public List<BatchType> BatchTypes { get; set; } = new List<BatchType>();

        public List<BatchStatus> BatchStatuses { get; set; } = new List<BatchStatus>();

        public enum SortByType
        {
            RecordedDate,
            Hold_Virtual_Status,
            Hold_Virtual_RecordedDate,
            Hold_Status,
            Hold_RecordedDate
        }

        public SortByType SortBy { get; set; } = SortByType.Hold_Status;

        public bool IsCollapsed { get; set; } = true;

        public int MaxBatches { get; set; } = 50;
    }
}
