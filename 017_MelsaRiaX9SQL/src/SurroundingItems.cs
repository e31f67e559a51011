/*
 * Holds nullable IDs for the items around an item, where each before and after ID has a matching
 * amount, while the first and last entries carry only an ID.
 */
namespace MelsaRia.X9SQL
{
    public class SurroundingItems
    {
        public long? FirstItemID { get; set; }
        public long? LastItemID { get; set; }
        public long? BeforeBundleItemID { get; set; }
        public decimal? BeforeBundleItemAmount { get; set; }
        public long? AfterBundleItemID { get; set; }
        public decimal? AfterBundleItemAmount { get; set; }
        public long? BeforeItemID { get; set; }
        public decimal? BeforeItemAmount { get; set; }
        public long? AfterItemID { get; set; }
        public decimal? AfterItemAmount { get; set; }
    }
}
