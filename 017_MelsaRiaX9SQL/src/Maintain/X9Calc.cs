/*
 * Recalculates item summaries. The boolean RecalcItemSummary runs the per-grouping overload for
 * cash letters, files and bundles, and also for vendors in vendor mode. Each of those calls
 * DbItemSummary.ItemSummaryCalc, with retry settings chosen from the background and
 * full-calculation flags. Background runs return at once while database maintenance is under way.
 * RecalcToday and RecalcFile pass the work to DbItemSummary and only log the outcome.
 */
using System;
using System.Threading;

using MelsaRia.Internal;

namespace MelsaRia.X9SQL.Maintain
{
	public class X9Calc
	{
		public static bool IsDoingMaintenance()
		{
			return DbVersion.IsDoingMaintenance(DbCommon.GetOptions());
        }

		/// <summary>
		/// Runs a full recalculation across all groupings, then one limited to the given file. True
		/// when either of them completed (see RecalcItemSummary); any exception gives false.
		/// </summary>
		public static bool ItemSummaryCalcCompleted(long? fileId)
		{
			bool result = false;
			try
			{
				// The non-short-circuit | makes both calls run even when the first returns true.
				result = RecalcItemSummary(X9Settings.ConnectionString, false, fullCalc: true)
					| RecalcItemSummary(X9Settings.ConnectionString, false, fullCalc: true, fileId);
			}
			catch
			{
				result = false;
			}
			return result;
		}

		public static bool RecalcItemSummary(string _DBConnection, bool inBackground = false, bool fullCalc = false, long? fileId = null)
		{
			bool result = false;
			// The & operator queries IsDoingMaintenance even for foreground calls, but only
			// background calls are skipped.
			if (IsDoingMaintenance() & inBackground)
			{
				return false;
			}
			DBLogger dbLogger = new DBLogger("Recalc Item Summary");
			Benchmark benchmark = new Benchmark();
			int cashLetterCount = RecalcItemSummary(_DBConnection, EGroupBy.ByCashLetter, inBackground, fullCalc, fileId);
			int fileCount = RecalcItemSummary(_DBConnection, EGroupBy.ByFile, inBackground, fullCalc, fileId);
			int bundleCount = RecalcItemSummary(_DBConnection, EGroupBy.ByBundle, inBackground, fullCalc, fileId);
			// Success needs all three groupings to report rows. The overload swallows exceptions,
			// so a grouping that failed reports its partial count or 0.
			result = fileCount > 0 && cashLetterCount > 0 && bundleCount > 0;
			int vendorCount = 0;
			if (X9Settings.VendorMode)
			{
				// The vendor count is not limited to fileId and does not affect the result.
				vendorCount = RecalcItemSummary(_DBConnection, EGroupBy.ByVendor, inBackground, fullCalc);
			}
			if (fileCount + cashLetterCount + bundleCount + vendorCount > 0)
			{
				dbLogger.Benchmark = benchmark.Duration;
				bool traceSQL = X9Settings.TraceSQL;
			}
			return result;
		}

		public static void RecalcToday()
		{
			DBLogger dbLogger = new DBLogger();
			// Exceptions are logged and not rethrown, so callers cannot tell whether the
			// recalculation ran.
			try
			{
				DbItemSummary.ReCalcToday();
				dbLogger.LogInformationMessage("Recalculated files from today");
			}
			catch (Exception ex)
			{
				dbLogger.LogErrorMessage(ex);
			}
		}

		public static void RecalcFile(long? fileID)
		{
			DBLogger dbLogger = new DBLogger();
			dbLogger.FileID = fileID;
			try
			{
				DbItemSummary.ReCalcFile(fileID);
				dbLogger.LogInformationMessage("Recalculated file");
			}
			catch (Exception ex)
			{
				dbLogger.LogErrorMessage(ex);
			}
		}

		public static int RecalcItemSummary(string _DBConnection, EGroupBy eGroupBy, bool inBackground, bool fullCalc, long? fileId = null)
		{
			DBLogger dbLogger = new DBLogger($"Recalc Item Summary {eGroupBy}");
			Benchmark benchmark = new Benchmark();
			int rowCount = 0;
			int maxPreCalcCount = 2;
			try
			{
				if (IsDoingMaintenance() & inBackground)
				{
					return 0;
				}
				SqlOptions sqlOptions = new SqlOptions(_DBConnection);
				sqlOptions.Log = dbLogger;
				sqlOptions.CommandTimeout = 90;
				sqlOptions.NumberOfTries = 2;
				sqlOptions.WaitBetweenRetriesMs = 1000;
				// The flags apply in order, so fullCalc overrides background. Background alone
				// gives 3, 1 try and 3000 ms; both flags give 5, 10 tries and 1000 ms.
				if (inBackground)
				{
					maxPreCalcCount = 3;
					sqlOptions.NumberOfTries = 1;
					sqlOptions.WaitBetweenRetriesMs = 3000;
				}
				if (fullCalc)
				{
					maxPreCalcCount = 5;
					sqlOptions.NumberOfTries = 10;
					sqlOptions.WaitBetweenRetriesMs = 1000;
				}
				int remainingColl = 0;
				rowCount = DbItemSummary.ItemSummaryCalc(sqlOptions, eGroupBy, maxPreCalcCount, fileId, out remainingColl);
				if (fullCalc)
				{
					int extraPasses = 0;
					// Integer division happens before the cast: with maxPreCalcCount 5, a
					// remaining count of 11 gives 2 and loops, while 9 gives 1 and stops. Passes
					// therefore continue only while at least twice maxPreCalcCount remain, up to
					// 20.
					while ((decimal)(remainingColl / maxPreCalcCount) > 1m && extraPasses < 20)
					{
						extraPasses++;
						Thread.Sleep(sqlOptions.WaitBetweenRetriesMs);
						rowCount += DbItemSummary.ItemSummaryCalc(sqlOptions, eGroupBy, maxPreCalcCount, fileId, out remainingColl);
					}
				}
			}
			catch (Exception ex)
			{
				// The rows counted before the failure are still returned.
				dbLogger.Benchmark = benchmark.Duration;
				dbLogger.LogErrorMessage(ex);
			}
			return rowCount;
		}
	}
}
