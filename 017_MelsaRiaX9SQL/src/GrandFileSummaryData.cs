/*
 * Holds one described row of totals, giving daily and monthly amount, item count and file count,
 * each nullable.
 */
namespace MelsaRia.X9SQL
{
    public class GrandFileSummaryData
    {
        public string Description { get; set; }

        public decimal? DailyAmount { get; set; }
        public int? DailyItems { get; set; }
        public int? DailyFiles { get; set; }

        public decimal? MonthlyAmount { get; set; }
        public int? MonthlyItems { get; set; }
        public int? MonthlyFiles { get; set; }
        
    }
}
