/*
 * Follows the type 26 flow for record type 28, mapping the endorsing bank columns into the shared
 * BaseAddendumDetail properties so callers can read both addendum kinds the same way.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace MelsaRia.X9SQL.Query
{
	public class AddendumCDetail : BaseAddendumDetail
	{
		public override int X9RecordType
		{
			get { return 28; }
		}
	}

	internal class AddendumCDetailQuery : BaseQuery<AddendumCDetail, EmptyFieldTag>
	{
		protected override bool IsGrouped
		{
			get { return false; }
		}

		protected override bool IsDistinct
		{
			get { return false; }
		}

		public List<AddendumCDetail> GetAddendumCDetail(Int64? nItemID)
		{
			X9SQLDataContext Conn  = GetDataContext(ConnectionString);

			// Building the query runs nothing: the SQL executes only when CopyResults enumerates
			// it, and query.ToString() supplies its command text for tracing.
			var query =
				Conn._X937_28_AddendumCs.
					Where(a => a.ItemID == nItemID).
					OrderBy(a => a.AddendRecordNum).ThenBy(a => a.AddendCID).
					Select(a =>
						   new AddendumCDetail
						   {
							   ID = a.ItemID,
							   BusinessDate = a.EndorsingBankDt,
							   ConversionIndicator = a.EndorsingConversionIndicator,
							   RoutingNum = a.EndorsingRoutingNum,
							   SequenceNum = a.EndorsingSeqNum,
							   TruncatorIndicator = a.TruncationIndicator,
						   }
					);
			TraceSQL("AddendumCDetail", query.ToString());

			Internal.Benchmark bench = new Internal.Benchmark();
			var results = CopyResults(query);
			TraceSQLBenchmark("AddendumCDetail", query.ToString(), bench);
			DbCommon.LogIfSlow("AddendumCDetail", bench, Conn.CommandTimeout, query.ToString());

			// Disposed only after CopyResults has copied every row into a list, because the
			// deferred query needs the open context.
			Conn.Dispose();

			return results;
		}
	}
}
