/*
 * Writes and checks the per-file processing checklist through a stored procedure and a scalar
 * function, sending every name parameter together with a stale-minutes window. Update takes the
 * window from X9Settings, while AlreadyInFileCheckList takes it from its caller. Both catch every
 * exception, hand it to DbCommon.HandleException and report false if that returns.
 */
using System;
using MelsaRia.X9SQL.Query;
using System.Data.SqlClient;
using System.Data;
using System.Collections.Generic;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
	internal class DbFileCheckList
	{
		public static bool Update(SqlOptions o, FileCheckList info)
		{
			int? recordCount = null;

			try
			{
				using (var conn = new SqlConnection(o.ConnectionString))
				using (var cmd = new SqlCommand("_FileCheckList_UPDATE", conn))
				{
					cmd.CommandType = CommandType.StoredProcedure;
					conn.Open();

					// The file reference and the four file names are always sent, each name
					// declared with a size of 400.
					cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileRef", info.FileRef, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@ReceivedFileName", info.ReceivedFileName, 400, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@TiffPassFileName1", info.TiffPassFileName1, 400, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@TiffPassFileName2", info.TiffPassFileName2, 400, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@MicrIqaPassFileName", info.MicrIqaPassFileName, 400, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@StaleMinutes", X9Settings.StaleMinutes, ParameterDirection.Input));

					// Each stage result is added only when it has a value, so the procedure
					// receives no parameter at all for stages left null. Values are sent as their
					// int casts.
					if (info.ConvertTo187.HasValue)
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ConvertTo187", (int)info.ConvertTo187.Value, ParameterDirection.Input));
					if (info.TiffPass.HasValue)
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@TiffPass", (int)info.TiffPass.Value, ParameterDirection.Input));
					if (info.MicrIqaPass.HasValue)
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@MicrIqaPass", (int)info.MicrIqaPass.Value, ParameterDirection.Input));
					if (info.CarPass.HasValue)
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@CarPass", (int)info.CarPass.Value, ParameterDirection.Input));
					if (info.DatabaseLoad.HasValue)
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@DatabaseLoad", (int)info.DatabaseLoad.Value, ParameterDirection.Input));
					if (info.EndorsePass.HasValue)
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@EndorsePass", (int)info.EndorsePass.Value, ParameterDirection.Input));
					if (info.RoutingPass.HasValue)
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@RoutingPass", (int)info.RoutingPass.Value, ParameterDirection.Input));

					// The error parameter is added after all optional ones, so its place in the
					// collection varies with how many stages were set.
					cmd.Parameters.Add(SqlParameterEx.ErrParam());

					recordCount = cmd.ExecuteNonQueryWithRetry(o);
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			// A null recordCount (no execution, or a handled failure) compares as false, as does a
			// count of 0.
			return (recordCount > 0);
		}

		//Checks if the file is already in the pipeline
		public static bool AlreadyInFileCheckList(SqlOptions o, string filename, int staleMinutes)
		{
			bool? bFound = false;

			try
			{
				var parms = new List<SqlParameter>();

				parms.Add(SqlParameterEx.CreateAsVarChar("@ReceivedFileName", filename, 400, ParameterDirection.Input));
				parms.Add(SqlParameterEx.CreateAsInt("@StaleMinutes", staleMinutes, ParameterDirection.Input));

				bFound = DbCommon.ExecuteFunctionAsBool(o, "_fnAlreadyInFileCheckList", parms);
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}

			// Treats a null function result the same as not found.
			return bFound == true;
		}
	}
}
