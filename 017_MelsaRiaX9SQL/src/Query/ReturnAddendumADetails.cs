/*
 * Reads the record type 32 return addenda for one return item, ordered by record number and row
 * ID, then parses each row's text business date into BusinessDate. Unlike the other addendum
 * queries, it takes its connection string as an argument. It also traces the benchmark and checks
 * for slowness before CopyResults runs the query.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Query
{
	public class ReturnAddendumADetail : BaseAddendumDetail
	{
		public override int X9RecordType
		{
			get { return 32; }
		}
	}

	internal class ReturnAddendumADetailQuery : BaseQuery<ReturnAddendumADetail, EmptyFieldTag>
	{
		protected override bool IsGrouped
		{
			get { return false; }
		}

		protected override bool IsDistinct
		{
			get { return false; }
		}

		public List<ReturnAddendumADetail> GetReturnAddendumADetail(String strConnection, Int64? nReturnItemID)
		{
			X9SQLDataContext Conn = GetDataContext(strConnection);

			Internal.Benchmark bench = new Internal.Benchmark();
			var query =
				Conn._X937_32_ReturnAddendumAs.
					Where(a => a.ReturnItemID == nReturnItemID).
					OrderBy(a => a.RetAddendARecordNum).ThenBy(a => a.RetAddendAID).
					Select(a =>
						   new ReturnAddendumADetail
						   {
							   ID = a.ReturnItemID,
							   BusinessDateString = a.BOFDBusinessDate,
							   ConversionIndicator = a.BOFDConversionIndicator,
							   RoutingNum = a.BOFDRoutingNum,
							   SequenceNum = a.BOFDSequenceNum,
							   TruncatorIndicator = a.TruncationIndicator,
						   }
					);
			TraceSQL("ReturnAddendumADetail", query.ToString());
			TraceSQLBenchmark("ReturnAddendumADetail", query.ToString(), bench);

			DbCommon.LogIfSlow("ReturnAddendumADetail", bench, Conn.CommandTimeout, query.ToString());

			// Rows are parsed one at a time with ToDateTime(true); a failure leaves that row's
			// BusinessDate null and does not stop the others.
			var results = CopyResults(query);
			foreach (var result in results)
			{
				try
				{
					result.BusinessDate = result.BusinessDateString.ToDateTime(true);
				}
				catch
				{
					result.BusinessDate = null;
				}
			}

			Conn.Dispose();

			return results;
		}
	}
}
