/*
 * Common shape shared by the addendum detail kinds; each subclass supplies only its record type
 * number.
 */
using System;

namespace MelsaRia.X9SQL.Query
{
	public abstract class BaseAddendumDetail
	{
		public abstract int X9RecordType { get; }

		public Int64 ID { get; set; }
		public String RoutingNum { get; set; }
		public DateTime? BusinessDate { get; set; }
		/// <summary>
		/// Holds raw date text for rows whose date column is a string; it is parsed into
		/// BusinessDate afterward.
		/// </summary>
		internal String BusinessDateString { get; set; }
		public String SequenceNum { get; set; }
		public Char? TruncatorIndicator { get; set; }
		public Char? ConversionIndicator { get; set; }
		public String ReturnReason { get; set; }
		public String UserData { get; set; }
	}
}
