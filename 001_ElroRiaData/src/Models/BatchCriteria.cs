/*
 * Carries the filters for selecting batches: optional created and approved date ranges, a
 * calculation status, lists of batch statuses, batch types and section ids, and a list of sort
 * orders. By default there is no status list, the section list is empty, IgnoreListsWithNoItems is
 * true and the order is by creation date, ascending.
 */
using System;
using System.Collections.Generic;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    public class BatchCriteria
    {
        public DateTime? CreatedStartDateTime { get; set; }

        public DateTime? CreatedEndDateTime { get; set; }

        public DateTime? ApprovedStartDateTime { get; set; }

        public DateTime? ApprovedEndDateTime { get; set; }

        public CalculationStatus? CalcStatus { get; set; }

        public List<BatchStatus> BatchStatusList { get; set; }

        public List<BatchType> BatchTypeList { get; set; }

        public List<long> SectionIdList { get; set; }

        public bool IgnoreListsWithNoItems { get; set; }

        public List<BatchOrderBy> OrderBy { get; set; }

        public BatchCriteria()
        {
            // Left null rather than empty, unlike SectionIdList, so readers must expect both null
            // and empty.
            BatchStatusList = null;
            OrderBy = new List<BatchOrderBy> { BatchOrderBy.CreateDateAscending };
            IgnoreListsWithNoItems = true;
            SectionIdList = new List<long>();
        }
    }
}
