/*
 * Reads the record type 35 return addenda for one return item, ordered by record number and row
 * ID. It maps the endorsing bank columns and, unlike the other addendum queries, the ReturnReason
 * column too.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace MelsaRia.X9SQL.Query
{
	public class ReturnAddendumDDetail : BaseAddendumDetail
	{
		public override int X9RecordType
		{
			get { return 35; }
		}
	}

	internal class ReturnAddendumDDetailQuery : BaseQuery<ReturnAddendumDDetail, EmptyFieldTag>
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
		/// Uses the ConnectionString property, so that must be set before calling; ID in each
		/// result holds the return item ID.
		/// </summary>
		public List<ReturnAddendumDDetail> GetReturnAddendumDDetail(Int64? nReturnItemID)
		{
			X9SQLDataContext Conn  = GetDataContext(ConnectionString);

			Internal.Benchmark bench = new Internal.Benchmark();
			var query =
				Conn._X937_35_ReturnAddendumDs.
					Where(a => a.ReturnItemID == nReturnItemID).
					OrderBy(a => a.RetAddendDRecNum).ThenBy(a => a.RetAddendDID).
					Select(a =>
						   new ReturnAddendumDDetail
						   {
							   ID = a.ReturnItemID,
							   BusinessDate = a.EndorsingBankDt,
							   ConversionIndicator = a.EndorsingConversionIndicator,
							   RoutingNum = a.EndorsingRoutingNum,
							   SequenceNum = a.EndorsingSeqNum,
							   TruncatorIndicator = a.TruncationIndicator,
							   ReturnReason = a.ReturnReason,
						   }
					);
			TraceSQL("ReturnAddendumDDetail", query.ToString());
			TraceSQLBenchmark("ReturnAddendumDDetail", query.ToString(), bench);
			DbCommon.LogIfSlow("ReturnAddendumDDetail", bench, Conn.CommandTimeout, query.ToString());

			// The deferred query runs here, after the trace and slow-query checks, and the context
			// is disposed only once the rows are copied.
			var results = CopyResults(query);

			Conn.Dispose();

			return results;
		}
	}
}
