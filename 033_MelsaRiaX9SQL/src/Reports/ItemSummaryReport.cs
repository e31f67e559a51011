/*
 * Builds an SSRS item summary report for the date range in the export options, doing all the work
 * in its constructor. It sets the report parameters, then loads per-file item summaries for
 * incoming forward items and hands them to the report as one data source named "ItemSummaryData".
 * Each summary is flattened into an ItemSummaryData row, which copies its totals and picks counts
 * and amounts for two chosen item categories at two chosen status positions.
 * ItemSummaryByCategoryParameters carries those four choices from the caller into both the report
 * parameters and the flattening step.
 */
using System;
using System.Collections.Generic;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Settings;
using Microsoft.Reporting.WebForms;

namespace MelsaRia.X9SQL.Reports
{
    public class ItemSummaryReport : SsrsReportBase
    {
        private ExportOptions _exportOptions;
        private ItemSummaryByCategoryParameters _itemSummaryByCategoryParameters;

        /// <summary>
        /// ItemCategory1 and ItemCategory2 are matched against ItemCategoryID. The two status
        /// indexes are positions in each category's SubAmount and SubCount.
        /// </summary>
        public class ItemSummaryByCategoryParameters
        {
            public int ItemCategory1 { get; set; }
            public int ItemCategory2 { get; set; }
            public int ItemStatusIndex1 { get; set; }
            public int ItemStatusIndex2 { get; set; }
        }

        /// <summary>
        /// Properties are nullable, so category fields stay null when a summary has no matching
        /// category.
        /// </summary>
        public class ItemSummaryData
        {
            public DateTime? Day { get; set; }
            public int? NumItems { get; set; }
            public decimal? TotalAmount { get; set; }
            public int? NumDuplicateItemsDetected { get; set; }
            public int? NumItemsWaitingReview { get; set; }             
            public int? Category1Status1Count { get; set; }
            public int? Category1Status2Count { get; set; }
            public decimal? Category1Status1Amount { get; set; }
            public decimal? Category1Status2Amount { get; set; }
            public int? Category2Status1Count { get; set; }
            public int? Category2Status2Count { get; set; }
            public decimal? Category2Status1Amount { get; set; }
            public decimal? Category2Status2Amount { get; set; }

            public void SetData(ItemSummary itemSummary, ItemSummaryByCategoryParameters itemSummaryByCategoryParameters)
            {
                // A missing Day becomes default(DateTime).Date, that is DateTime.MinValue, and any
                // time part is dropped.
                Day = itemSummary.Day.GetValueOrDefault().Date;
                NumItems = itemSummary.NumItems;
                TotalAmount = itemSummary.TotalItemAmount;
                NumDuplicateItemsDetected = itemSummary.NumDuplicateItemsDetected;
                NumItemsWaitingReview = itemSummary.NumItemsWaitingReview;

                List<ItemCategorySummary> itemCategory;
                // With no category list, all eight category fields stay null.
                if ((itemCategory = itemSummary.TotalItemCategories) != null)
                {
                    foreach (ItemCategorySummary d in itemCategory)
                    {
                        // A null ItemCategoryID counts as 0. Because of the else-if, a category
                        // equal to both choices fills only the Category1 fields. If the list holds
                        // a category twice, the later entry wins.
                        int itemCategoryId = d.ItemCategoryID.GetValueOrDefault(0);
                        if (itemCategoryId == itemSummaryByCategoryParameters.ItemCategory1)
                        {
                            Category1Status1Amount = d.SubAmount[itemSummaryByCategoryParameters.ItemStatusIndex1];
                            Category1Status1Count = d.SubCount[itemSummaryByCategoryParameters.ItemStatusIndex1];
                            Category1Status2Amount = d.SubAmount[itemSummaryByCategoryParameters.ItemStatusIndex2];
                            Category1Status2Count = d.SubCount[itemSummaryByCategoryParameters.ItemStatusIndex2];
                        }
                        else if (itemCategoryId == itemSummaryByCategoryParameters.ItemCategory2)
                        {
                            Category2Status1Amount = d.SubAmount[itemSummaryByCategoryParameters.ItemStatusIndex1];
                            Category2Status1Count = d.SubCount[itemSummaryByCategoryParameters.ItemStatusIndex1];
                            Category2Status2Amount = d.SubAmount[itemSummaryByCategoryParameters.ItemStatusIndex2];
                            Category2Status2Count = d.SubCount[itemSummaryByCategoryParameters.ItemStatusIndex2];
                        }
                    }
                }
            }
        }       
       
        /// <summary>
        /// Wraps any failure, including one from the query, in an Exception whose message names the
        /// data source.
        /// </summary>
        private void AddReportDataSource(ref List<ReportDataSource> sources, string name, DateTime? dtFrom, DateTime? dtTo, EFileDirection fileDirection, EItemType itemType)
        {
            try
            {
                List<ItemSummaryData> list = new List<ItemSummaryData>();
                new X9Query(X9Settings.ConnectionString);
                QueryOptions options = new QueryOptions();
                // Asks for return files to be excluded and for newest-first order. GetSummaryData
                // decides what actually reaches the query.
                var summaryData =
                    GetSummaryData(options, dtFrom, dtTo, excludeReturnFiles: true, 
                        fileDirection: fileDirection, itemType: itemType, ascending: false);
                foreach (ItemSummary item in summaryData)
                {
                    ItemSummaryData subItem = new ItemSummaryData { };
                    subItem.SetData(item, _itemSummaryByCategoryParameters);
                    list.Add(subItem);
                }
                // The name binds the list to the dataset of that name in the report definition.
                ReportDataSource dataSrc = new ReportDataSource(name, list);
                sources.Add(dataSrc);
            }
            catch (Exception ex)
            {
                throw new Exception("Error creating report data source for " + name, ex);
            }
        }

        /// <summary>
        /// StartDate and EndDate must have values, since .Value on a null one throws
        /// InvalidOperationException. Parameters are set before the data is loaded, and a query
        /// failure surfaces here through the wrapped exception from AddReportDataSource.
        /// </summary>
        public ItemSummaryReport(ExportOptions exportOptions, ItemSummaryByCategoryParameters itemSummaryByCategoryParameters)
        {
            _exportOptions = exportOptions;
            _itemSummaryByCategoryParameters = itemSummaryByCategoryParameters;
            var parms = new Dictionary<string, object>
            {
                {"StartDate", exportOptions.StartDate.Value.ToShortDateString()},
                {"EndDate", exportOptions.EndDate.Value.ToShortDateString()},
                {"BankName", X9Settings.ReportHeader},
                {"ItemCategory1", X9Categories.ToCategoryName(itemSummaryByCategoryParameters.ItemCategory1)},
                {"ItemCategory2", X9Categories.ToCategoryName(itemSummaryByCategoryParameters.ItemCategory2)},
                {"ItemStatus1", X9Categories.ToCategoryName(itemSummaryByCategoryParameters.ItemStatusIndex1)},
                {"ItemStatus2", X9Categories.ToCategoryName(itemSummaryByCategoryParameters.ItemStatusIndex2)}
            };
            SetReportParameters(parms);

            List<ReportDataSource> sources = new List<ReportDataSource>();
            // Only incoming forward items are loaded.
            AddReportDataSource(ref sources, "ItemSummaryData", exportOptions.StartDate, exportOptions.EndDate, EFileDirection.Incoming, EItemType.ForwardItem);
            SetReportDataSources(sources);
        }

        protected override string GetReportTitle()
        {
            return "Item Summary Report";
        }

        protected override string GetReportId()
        {
            return "X9_ITEMSUMMARY";
        }

        /// <summary>
        /// The third argument to GetItemSummaryByFile is null when
        /// ReturnDeposits_Routing_InReturns_OutForwards is on, whatever excludeReturnFiles says.
        /// Otherwise it is false when excludeReturnFiles is true and null when it is false. From
        /// AddReportDataSource, with the setting off, that gives false.
        /// </summary>
        private List<ItemSummary> GetSummaryData(QueryOptions options, DateTime? startDate, DateTime? endDate, bool excludeReturnFiles,
            EFileDirection fileDirection, EItemType itemType, bool ascending = true)
        {
            var x9Query = new X9Query(X9Settings.ConnectionString);
            return x9Query.GetItemSummaryByFile(options, startDate, endDate, X9Settings.ReturnDeposits_Routing_InReturns_OutForwards
                ? (bool?)null
                : (excludeReturnFiles ? (bool?)false : null), fileDirection, itemType, ascending);

        }
    }
}
