/*
 * Holds the values exported for one item: sequence number, business date, account and check
 * numbers, amount, and an index and length for front and rear image data, where each number and
 * date may be null.
 */
using System;

namespace MelsaRia.X9SQL.Export
{
    internal class ItemExportInfo
	{
        public string SequenceNum { get; set; }
        public DateTime? BusinessDate { get; set; }
        public string AccountNumber { get; set; }
        public string CheckNumber { get; set; }
        public decimal? ItemAmount { get; set; }
        public long? FrontImageDataIndex { get; set; }
        public int? FrontImageDataLength { get; set; }
        public long? RearImageDataIndex { get; set; }
        public int? RearImageDataLength { get; set; }
	}
}
