/*
 * Reads the record type 26 addendum rows for one item through the LINQ to SQL data context and
 * copies each into an AddendumADetail, ordered by record number and then by row ID. The query is
 * traced, run by CopyResults while benchmarked, and logged if slow, and the context is disposed
 * before returning.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace MelsaRia.X9SQL.Query
{
	public class AddendumADetail : BaseAddendumDetail
	{
		public override int X9RecordType
		{
			get { return 26; }
		}
	}

	internal class AddendumADetailQuery : BaseQuery<AddendumADetail, EmptyFieldTag>
	{
		protected override bool IsGrouped
		{
			get { return false; }
		}

		protected override bool IsDistinct
		{
			get { return false; }
		}

		/// <summary>
		/// ConnectionString must be set first, because its getter reads the Conn property. The
		/// local Conn below is the data context and hides that property.
		/// </summary>
		public List<AddendumADetail> GetAddendumADetail(Int64? nItemID)
		{
			X9SQLDataContext Conn = GetDataContext(ConnectionString);
			var query =
				Conn._X937_26_AddendumAs.
					Where(a => a.ItemID == nItemID).
					OrderBy(a => a.AddendRecordNum).ThenBy(a => a.AddendAID).
					Select(a =>
						   new AddendumADetail
						   {
							   ID = a.ItemID,
							   BusinessDate = a.BOFDBusinessDt,
							   ConversionIndicator = a.BOFDConversionIndicator,
							   RoutingNum = a.BOFDRoutingNum,
							   SequenceNum = a.BOFDSeqNum,
							   TruncatorIndicator = a.TruncationIndicator,
						   }
					);
			TraceSQL("AddendumADetail", query.ToString());

			Internal.Benchmark bench = new Internal.Benchmark();
			var results = CopyResults(query);
			TraceSQLBenchmark("AddendumADetail", query.ToString(), bench);
			DbCommon.LogIfSlow("AddendumADetail", bench, Conn.CommandTimeout, query.ToString());

			Conn.Dispose();

			return results;
		}
	}
}
