/*
 * Runs the _Export_GetImageArchiveItems stored procedure and turns each returned row into an
 * ImageArchiveItemInfo. One method writes each record to a text file as it is read; the other
 * collects all records into a list. Both map the same columns with the reader extension getters.
 * Both pass any exception to DbCommon.HandleException and then return what was produced so far.
 * Retrying the query is left to ExecuteReaderWithRetry, which gets the same SqlOptions.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Collections.Generic;

using MelsaRia.Tools.Extensions;
using MelsaRia.X9SQL.Export;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Database
{
    /// <summary>
    /// Has no fields and only static methods, so every call opens and closes its own connection and
    /// shares nothing with other calls.
    /// </summary>
    public class DbItemExport
    {
        /// <summary>
        /// Returns the number of records written to filePath. If DbCommon.HandleException returns
        /// instead of throwing, the count covers only the records written before the failure; for
        /// example, a failure mapping the 38th row returns 37.
        /// </summary>
        public static int WriteImageArchiveItemsToCsv(string filePath, SqlOptions o, DateTime dtFrom, DateTime dtTo, bool forPayed, bool forReturned)
        {
            int p_nCount = 0;
            try
            {

                // File.CreateText creates or truncates the file before the connection opens, so a
                // failed query still leaves an empty or partial file. The writer is disposed last,
                // after the reader, command and connection.
                using (TextWriter tw = File.CreateText(filePath))
                {
                    using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                    {
                        using (SqlCommand sql = new SqlCommand(@"_Export_GetImageArchiveItems", conn))
                        {
                            sql.CommandType = CommandType.StoredProcedure;

                            // Parameters
                            sql.Parameters.Add(SqlParameterEx.CreateAsDateTime("@StartDate", dtFrom));
                            sql.Parameters.Add(SqlParameterEx.CreateAsDateTime("@EndDate", dtTo));
                            sql.Parameters.Add(SqlParameterEx.CreateAsBit("ForPayed", forPayed));
                            sql.Parameters.Add(SqlParameterEx.CreateAsBit("ForReturned", forReturned));

                            #region Retry logic
                            // The connection must be open before ExecuteReaderWithRetry runs the
                            // command, because SqlCommand does not open a closed connection
                            // itself.
                            conn.Open();
                            using (SqlDataReader dr = sql.ExecuteReaderWithRetry(o))
                            {
                                #region Returns
                                while (dr.Read())
                                {
                                    ImageArchiveItemInfo rec = new ImageArchiveItemInfo();
                                    rec.FileName = dr.GetString("FileName");
                                    rec.CashLetterBusinessDate = dr.GetDateTime("CashLetterBusinessDate");
                                    rec.TracerSequenceNum = dr.GetString("TracerSequenceNum");
                                    rec.CheckNumber = dr.GetString("CheckNumber");
                                    rec.AccountNumber = dr.GetString("AccountNumber");
                                    rec.ItemAmount = dr.GetDecimal("ItemAmount", 0);
                                    rec.FrontImageDataIndex = dr.GetLong("FrontImageDataIndex");
                                    rec.FrontImageDataLength = dr.GetInt("FrontImageDataLength");
                                    rec.RearImageDataIndex = dr.GetLong("RearImageDataIndex");
                                    rec.RearImageDataLength = dr.GetInt("RearImageDataLength");
                                    rec.ReturnCode = dr.GetString("ReturnCode");
                                    rec.CatalystReturnCode = dr.GetString("CatalystReturnCode");
                                    rec.ReturnDateTime = dr.GetDateTimeOrNull("ReturnDateTime");

                                    // Each record is written as soon as it is read, so memory use
                                    // does not grow with the number of rows. The count is raised
                                    // only after WriteToFile returns.
                                    rec.WriteToFile(tw);                                    
                                    p_nCount++;
                                } // end of while loop
                                #endregion
                            } // end of using (SqlDataReader dr = sql.ExecuteReaderWithRetry(o))
                            #endregion
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o, "");
            }
            return p_nCount;
        }

        /// <summary>
        /// Runs the same query and column mapping as WriteImageArchiveItemsToCsv but keeps the
        /// records in a list. dtFrom and dtTo may be null, and fileID can narrow the query. An
        /// empty list comes back when no rows match, or when an exception is handled without
        /// rethrowing before any row was read.
        /// </summary>
        public static List<ImageArchiveItemInfo> GetImageArchiveItems(SqlOptions o, long? fileID, DateTime? dtFrom, DateTime? dtTo, bool forPayed, bool forReturned)
        {
            List<ImageArchiveItemInfo> p_List = new List<ImageArchiveItemInfo>();
            try
            {
                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand sql = new SqlCommand(@"_Export_GetImageArchiveItems", conn))
                    {
                        sql.CommandType = CommandType.StoredProcedure;

                        // Parameters
                        sql.Parameters.Add(SqlParameterEx.CreateAsDateTime("@StartDate", dtFrom));
                        sql.Parameters.Add(SqlParameterEx.CreateAsDateTime("@EndDate", dtTo));
                        sql.Parameters.Add(SqlParameterEx.CreateAsBit("@ForPayed", forPayed));
                        sql.Parameters.Add(SqlParameterEx.CreateAsBit("@ForReturned", forReturned));

                        // @FileID is added only for a positive id, because null becomes 0 through
                        // ??. So fileID null, 0 or -5 all leave the parameter out, while fileID 42
                        // sends @FileID = 42.
                        if ((fileID ?? 0) > 0)
                        {
                            sql.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID));
                        }

                        #region Retry logic
                        conn.Open();

                        using (SqlDataReader dr = sql.ExecuteReaderWithRetry(o))
                        {
                            #region Returns
                            while (dr.Read())
                            {
                                ImageArchiveItemInfo rec = new ImageArchiveItemInfo();
                                rec.FileName = dr.GetString("FileName");
                                rec.CashLetterBusinessDate = dr.GetDateTime("CashLetterBusinessDate");
                                rec.TracerSequenceNum = dr.GetString("TracerSequenceNum");
                                rec.CheckNumber = dr.GetString("CheckNumber");
                                rec.AccountNumber = dr.GetString("AccountNumber");
                                rec.ItemAmount = dr.GetDecimal("ItemAmount", 0);
                                rec.FrontImageDataIndex = dr.GetLong("FrontImageDataIndex");
                                rec.FrontImageDataLength = dr.GetInt("FrontImageDataLength");
                                rec.RearImageDataIndex = dr.GetLong("RearImageDataIndex");
                                rec.RearImageDataLength = dr.GetInt("RearImageDataLength");
                                rec.ReturnCode = dr.GetString("ReturnCode");
                                rec.CatalystReturnCode = dr.GetString("CatalystReturnCode");
                                rec.ReturnDateTime = dr.GetDateTimeOrNull("ReturnDateTime");

                                // Every row stays in memory until the reader is exhausted, so a
                                // wide date range produces a correspondingly large list.
                                p_List.Add(rec);
                            } // end of while loop
                            #endregion
                        }
                        #endregion
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o, "");
            }
            return p_List;
        }
    } // end of class
} // end of namespace
