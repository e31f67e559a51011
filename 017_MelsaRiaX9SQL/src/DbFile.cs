/*
 * Wraps single-row lookups, list queries and updates against the file, cash letter and file
 * control tables, each opening its own connection from the options' connection string and reading
 * rows through ExecuteReaderWithRetry or the DbCommon helpers. Most methods catch every exception,
 * pass it to DbCommon.HandleException and then return a default (null, false, 0 or an empty or
 * partial list) if that call returns. DeleteFile and BackgroundDeleteBlock rethrow after handling,
 * and the two FromItem lookups have no catch at all. GetFile builds on GetFiles, and
 * FlagForDeletion and ClearFileURL build on UpdateFile, which appends the FileID filter to their
 * base statements.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Query;
using System.Linq;

namespace MelsaRia.X9SQL
{
	internal static class DbFile
	{
		/// <summary>
		/// Resolves the options from the connection string and then delegates to the overload
		/// below, so each call pays for one GetOptions lookup.
		/// </summary>
		public static Int64? GetFileRef(string _Connection, Int64? _FileID)
		{
			var o = DbCommon.GetOptions(_Connection);

			return GetFileRef(_Connection, o, _FileID);
		}

		public static Int64? GetFileRef(string _Connection, SqlOptions o, Int64? _FileID)
		{
			// Stays null when the function call fails and HandleException returns, so callers
			// cannot tell a failure apart from a missing reference.
			Int64? value = null;

			try
			{
				var parms = new List<SqlParameter>();

				parms.Add(SqlParameterEx.CreateAsBigInt("@FileID", _FileID, ParameterDirection.Input));

				value = DbCommon.ExecuteFunctionAsLong(o, "_fnGetFileRef", parms);
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o, "");
			}

			return value;
		}

		public static Int64? GetFileID(SqlOptions o, Int64? _FileRef)
		{
			Int64? value = null;

			try
			{
				var parms = new List<SqlParameter>();

				parms.Add(SqlParameterEx.CreateAsBigInt("@FileRef", _FileRef, ParameterDirection.Input));

				value = DbCommon.ExecuteFunctionAsLong(o, "_fnGetFileID", parms);
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o, "");
			}

			return value;
		}

		/// <summary>
		/// Unlike GetFileID, there is no try/catch here, so any exception from
		/// ExecuteFunctionAsLong reaches the caller.
		/// </summary>
		public static Int64? GetFileIDFromItem(SqlOptions o, ItemIdentifier iid)
		{
			return DbCommon.ExecuteFunctionAsLong(o, "_fnGetFileIDFromItem", iid);
		}

		public static Int64? GetFileRefFromItem(SqlOptions o, ItemIdentifier iid)
		{
			return DbCommon.ExecuteFunctionAsLong(o, "_fnGetFileRefFromItem", iid);
		}

		public static bool IsReturnFile(SqlOptions o, Int64 _FileID)
		{
			// Starts as false, and the final "== true" also maps a null function result to false,
			// so failure, null and false all read as "not a return".
			bool? value = false;

			try
			{
				var parms = new List<SqlParameter>();

				parms.Add(SqlParameterEx.CreateAsBigInt("@FileID", _FileID, ParameterDirection.Input));

				value = DbCommon.ExecuteFunctionAsBool(o, "_fnIsReturnFile", parms);
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o, "");
			}

			return value == true;
		}

		public static bool IsReturnCL(SqlOptions o, Int64 _CLID)
		{
			bool? value = false;

			try
			{
				var parms = new List<SqlParameter>();

				parms.Add(SqlParameterEx.CreateAsBigInt("@CLID", _CLID, ParameterDirection.Input));

				value = DbCommon.ExecuteFunctionAsBool(o, "_fnIsReturnCL", parms);
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o, "");
			}

			return value == true;
		}

		public static bool IsReturnBundle(SqlOptions o, Int64 _BundleID)
		{
			bool? value = false;

			try
			{
				var parms = new List<SqlParameter>();

				parms.Add(SqlParameterEx.CreateAsBigInt("@BundleID", _BundleID, ParameterDirection.Input));

				value = DbCommon.ExecuteFunctionAsBool(o, "_fnIsReturnBundle", parms);
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o, "");
			}

			return value == true;
		}

		public static int ReIndex(SqlOptions o)
		{
			// A null result from the stored procedure, or a handled failure, is reported as 0 by
			// the coalesce at the end.
			int? recordCount = 0;

			try
			{
				recordCount = DbCommon.ExecuteStoredProc(o, "_ReIndex");
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			return recordCount ?? 0;
		}

		public static int DeleteFile(SqlOptions o, long fileID)
		{
			int? recordCount = 0;

			try
			{
				var parameters = new List<SqlParameter>();
				parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));

				recordCount = DbCommon.ExecuteStoredProc(o, "_DeleteFile", parameters);
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
				// Rethrows after handling so a failed delete is never mistaken for a zero-row
				// delete.
				throw;
			}

			return recordCount ?? 0;
		}

		public static DbFileInfo GetFile(SqlOptions o, long fileID)
		{
			// Passes null for both dates, so the date filters match every row and only the FileID
			// filter applies.
			var files = GetFiles(o, null, null, fileID);

			// If GetFiles hit an error that HandleException did not rethrow, the empty list makes
			// this throw "does not exist" rather than surface the original failure.
			if (files is null || files.Count == 0)
				throw new Exception(string.Format("File (ID={0}) does not exist", fileID));

			return files[0];
		}

		public static List<DbFileInfo> GetFiles(SqlOptions o, DateTime? dtFrom, DateTime? dtTo, long? fileID)
		{
			var files = new List<DbFileInfo>();

			try
			{
				// Each COALESCE turns a null parameter into the row's own value, making that
				// condition a no-op. For example, fileID 42 with null dates returns only file 42,
				// while all three null return every file. A row whose RecdDttm is NULL never
				// matches, since NULL compared with NULL is not true.
				var sql = "SELECT FileID, FileRef, Filename, FileURL, RecdDttm FROM _X937_01_File WHERE RecdDttm >= COALESCE(@fromDateTime, RecdDttm) AND RecdDttm <= COALESCE(@toDateTime, RecdDttm) AND FileID = COALESCE(@fileID, FileID) ";
				using (var conn = new SqlConnection(o.ConnectionString))
				using (var cmd = new SqlCommand(sql, conn))
				{
					cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@fromDateTime", dtFrom));
					cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@toDateTime", dtTo));
					cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@fileID", fileID, ParameterDirection.Input));

					conn.Open();
					using (var dr = cmd.ExecuteReaderWithRetry(o))
					{
						while (dr.Read())
						{
							var item = new DbFileInfo();

							item.FileID = dr.GetLongOrNull("FileID");
							item.FileRef = dr.GetLongOrNull("FileRef");
							item.RecordedDateTime = dr.GetDateTime("RecdDttm");
							// RecdDttm is read with the non-nullable GetDateTime, unlike the two
							// ID columns, which use the OrNull readers.
							item.FileName = dr.GetString("Filename");
							item.FileURL = dr.GetString("FileURL");

							files.Add(item);
						}
					}
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			return files;
		}

		public static List<DbFileInfo> GetIncompleteFiles(SqlOptions o, DateTime? dtFrom, DateTime? dtTo)
		{
			var files = new List<DbFileInfo>();

			try
			{
				// The LEFT OUTER JOIN plus "FC.FileControlID IS NULL" keeps only files with no
				// file control row at all, so a file drops out of this list once a control record
				// exists for it.
				var sql = "SELECT F.FileID, F.FileRef, F.Filename, F.FileURL, F.RecdDttm FROM _X937_01_File F LEFT OUTER JOIN _x937_99_FileControl AS FC ON FC.FileID = F.FileID WHERE RecdDttm >= COALESCE(@fromDateTime, F.RecdDttm) AND RecdDttm <= COALESCE(@toDateTime, F.RecdDttm) AND FC.FileControlID IS NULL ";
				using (var conn = new SqlConnection(o.ConnectionString))
				using (var cmd = new SqlCommand(sql, conn))
				{
					cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@fromDateTime", dtFrom));
					cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@toDateTime", dtTo));

					conn.Open();
					using (var dr = cmd.ExecuteReaderWithRetry(o))
					{
						while (dr.Read())
						{
							var item = new DbFileInfo();

							item.FileID = dr.GetLongOrNull("FileID");
							item.FileRef = dr.GetLongOrNull("FileRef");
							item.RecordedDateTime = dr.GetDateTime("RecdDttm");
							item.FileName = dr.GetString("Filename");
							item.FileURL = dr.GetString("FileURL");

							files.Add(item);
						}
					}
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			return files;
		}

		public static bool IsLoaded(SqlOptions o, long? fileID)
		{
			bool isLoaded = false;

			try
			{
				// A file counts as loaded as soon as at least one file control row carries its ID.
				// The loop below reads just the first row and stops.
				var sql = "SELECT FileID from _X937_99_FileControl where FileID=@FileID";
				using (var conn = new SqlConnection(o.ConnectionString))
				using (var cmd = new SqlCommand(sql, conn))
				{
					cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@fileID", fileID, ParameterDirection.Input));

					conn.Open();
					using (var dr = cmd.ExecuteReaderWithRetry(o))
					{
						while (dr.Read())
						{
							isLoaded = true;
							break;
						}
					}
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			return isLoaded;
		}


		public static List<DateTime> GetExportedCashLetterDates(SqlOptions o)
		{
			var list = new List<DateTime>();

			try
			{
				// Returns distinct business dates of cash letters in incoming files that are
				// marked exported but whose images are not. COALESCE treats a NULL flag as 0, so a
				// NULL ImagesExported still qualifies and a NULL FileExported does not.
				var sql = "SELECT DISTINCT c.BusinessDt from _X937_10_CashLetter C INNER JOIN _X937_01_File F on c.FileID = f.FileID " +
					"WHERE COALESCE(f.FileExported, 0) = 1 and COALESCE(f.ImagesExported, 0) = 0 and F.IsIncoming = 1 ";
				using (var conn = new SqlConnection(o.ConnectionString))
				using (var cmd = new SqlCommand(sql, conn))
				{
					conn.Open();
					using (var dr = cmd.ExecuteReaderWithRetry(o))
					{
						while (dr.Read())
						{
							var dt = dr.GetDateTimeOrNull("BusinessDt");
							// Rows with a NULL BusinessDt are skipped rather than added as a
							// default date.
							if (dt != null)
								list.Add(dt.Value);
						}
					}
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			return list;
		}

		public static List<long> GetCLIDs(SqlOptions o, long fileID)
		{
			var list = new List<long>();

			try
			{
				var sql = "SELECT CLID from _X937_10_CashLetter WHERE FileID = @FileID";
				using (var conn = new SqlConnection(o.ConnectionString))
				using (var cmd = new SqlCommand(sql, conn))
				{
					cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));

					conn.Open();
					using (var dr = cmd.ExecuteReaderWithRetry(o))
					{
						while (dr.Read())
						{
							var clid = dr.GetLongOrNull("CLID");
							if (clid != null)
								list.Add(clid.Value);
						}
					}
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			return list;
		}

		public static bool GetTodaysPaperFiles(SqlOptions o, out Int64? fileID, out Int64? clID, out Int64? bundleID, out string filename)
		{
			var found = false;

			// The out values are assigned before the try so they are defined even when the query
			// fails, with an empty string rather than null for the name.
			fileID = null;
			clID = null;
			bundleID = null;
			filename = "";

			try
			{
				var sql = "_X937_01_File_TodaysPaperFile";
				using (var conn = new SqlConnection(o.ConnectionString))
				using (var cmd = new SqlCommand(sql, conn))
				{
					cmd.CommandType = CommandType.StoredProcedure;

					conn.Open();
					using (var dr = cmd.ExecuteReaderWithRetry(o))
					{
						// Only the first row is used. Any further rows the procedure returns are
						// ignored, and found stays false when there are none.
						while (dr.Read())
						{
							fileID = dr.GetLongOrNull("FileID");
							clID = dr.GetLongOrNull("CLID");
							bundleID = dr.GetLongOrNull("BundleID");
							filename = dr.GetString("FileName");
							found = true;
							break;
						}
					}
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			return found;
		}

		public static bool GetFileByName(SqlOptions o, string fileName, string x937BundleID, 
			out Int64? fileID, out Int64? clID, out Int64? bundleID, out string filename)
		{
			var found = false;

			fileID = null;
			clID = null;
			bundleID = null;
			filename = "";

			try
			{
				var sql = "_X937_01_File_RetrieveByName";
				using (var conn = new SqlConnection(o.ConnectionString))
				using (var cmd = new SqlCommand(sql, conn))
				{
					// Values longer than the declared sizes (128 and 10) are passed to the helper
					// as given. How the parameter handles longer values depends on SqlParameterEx.
					cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@FileName", fileName, 128, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@X937BundleID", x937BundleID, 10, ParameterDirection.Input));
					cmd.CommandType = CommandType.StoredProcedure;

					conn.Open();
					using (var dr = cmd.ExecuteReaderWithRetry(o))
					{
						while (dr.Read())
						{
							fileID = dr.GetLongOrNull("FileID");
							clID = dr.GetLongOrNull("CLID");
							bundleID = dr.GetLongOrNull("BundleID");
							filename = dr.GetString("FileName");
							found = true;
							break;
						}
					}
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			return found;
		}

		public static bool GetGrandFileSummary(SqlOptions o, DateTime? dtFrom, DateTime? dtTo, DateTime? dtMonthFrom,
			out GrandFileSummaryData grandForward, out GrandFileSummaryData grandReturn)
		{
			bool found = false;

			// Both summaries are created up front, so callers always get non-null objects,
			// zero-filled when no row comes back.
			grandForward = new GrandFileSummaryData();
			grandReturn = new GrandFileSummaryData();

			try
			{
				var sql = "_Files_GetGrandFileSummary";
				using (var conn = new SqlConnection(o.ConnectionString))
				using (var cmd = new SqlCommand(sql, conn))
				{
					cmd.CommandType = CommandType.StoredProcedure;
					cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@StartDate", dtFrom));
					cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@MonthStartDate", dtMonthFrom));
					cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@EndDate", dtTo));

					conn.Open();
					using (var dr = cmd.ExecuteReaderWithRetry(o))
					{
						while (dr.Read())
						{
							// Columns with the F prefix fill the forward summary and columns with
							// the R prefix fill the return summary, each falling back to 0 as
							// passed to the reader helpers.
							grandForward.DailyItems = dr.GetInt("FDailyItems", 0);
							grandForward.DailyAmount = dr.GetDecimal("FDailyAmount", decimal.Zero);
							grandForward.DailyFiles = dr.GetInt("FDailyFiles", 0);
							grandForward.MonthlyItems = dr.GetInt("FMonthlyItems", 0);
							grandForward.MonthlyAmount = dr.GetDecimal("FMonthlyAmount", decimal.Zero);
							grandForward.MonthlyFiles = dr.GetInt("FMonthlyFiles", 0);

							grandReturn.DailyItems = dr.GetInt("RDailyItems", 0);
							grandReturn.DailyAmount = dr.GetDecimal("RDailyAmount", decimal.Zero);
							grandReturn.DailyFiles = dr.GetInt("RDailyFiles", 0);
							grandReturn.MonthlyItems = dr.GetInt("RMonthlyItems", 0);
							grandReturn.MonthlyAmount = dr.GetDecimal("RMonthlyAmount", decimal.Zero);
							grandReturn.MonthlyFiles = dr.GetInt("RMonthlyFiles", 0);

							found = true;
							break;
						}
					}
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			return found;
		}


		public static bool UpdateFile(SqlOptions o, long fileID, string baseUpdateSql)
		{
			bool flagSuccessful = false;

			try
			{
				// The base statement must not carry its own WHERE clause. For example,
				// FlagForDeletion becomes "UPDATE _X937_01_File SET FlagForDeletion = 1 WHERE
				// FileID = @FileID".
				var sql = baseUpdateSql + " WHERE FileID = @FileID";
				var parms = new List<SqlParameter>(){
					SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input) 
				};

				var recordCount = DbCommon.ExecuteSQL(o, "UpdateFile", sql, parms);
				// Success means exactly one affected row. An unknown FileID (0 rows) or a handled
				// failure returns false.
				flagSuccessful = recordCount == 1;
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			return flagSuccessful;
		}

		public static bool FlagForDeletion(SqlOptions o, long fileID)
		{
			return UpdateFile(o, fileID, "UPDATE _X937_01_File SET FlagForDeletion = 1");
		}

		public static bool ClearFileURL(SqlOptions o, long fileID)
		{
			return UpdateFile(o, fileID, "UPDATE _X937_01_File SET FileUrl=null");
		}

		public static int BackgroundDeleteBlock(SqlOptions o, Int32 top)
		{
			int? recordCount = 0;

			try
			{
				var parameters = new List<SqlParameter>();
				// The Int32 count is sent as a BigInt parameter.
				parameters.Add(SqlParameterEx.CreateAsBigInt("@top", top, ParameterDirection.Input));

				recordCount = DbCommon.ExecuteStoredProc(o, "_BackgroundDeleteBlock", parameters);
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
				// Rethrows like DeleteFile, so callers looping over blocks stop on failure instead
				// of reading it as 0 rows deleted.
				throw;
			}

			return recordCount ?? 0;
		}

		public static List<DbFileInfo> GetFilesFlaggedForDeletion(SqlOptions o)
		{
			var files = new List<DbFileInfo>();

			try
			{
				var sql = "_DeleteFile_GetFilesFlaggedForDeletion";
				using (var conn = new SqlConnection(o.ConnectionString))
				using (var cmd = new SqlCommand(sql, conn))
				{
					cmd.CommandType = System.Data.CommandType.StoredProcedure;

					conn.Open();
					using (var dr = cmd.ExecuteReaderWithRetry(o))
					{
						while (dr.Read())
						{
							// Only the ID, reference, name and the two item counts are filled
							// here. RecordedDateTime and FileURL keep their defaults on these
							// objects.
							var item = new DbFileInfo();

							item.FileID = dr.GetLongOrNull("FileID");
							item.FileRef = dr.GetLongOrNull("FileRef");
							item.FileName = dr.GetString("Filename");
							item.ItemCount = dr.GetInt("ItemCount", 0);
							item.ReturnItemCount = dr.GetInt("ReturnItemCount", 0);
							files.Add(item);
						}
					}
				}
			}
			catch (Exception x)
			{
				// The check is case-sensitive. An exception whose message contains lowercase
				// "timeout" skips HandleException entirely, and the rows read before it are
				// returned as a partial list.
				if (!x.Message.Contains("timeout"))
				{
					DbCommon.HandleException(x, o);
				}
			}

			return files;
		}

	}
}
