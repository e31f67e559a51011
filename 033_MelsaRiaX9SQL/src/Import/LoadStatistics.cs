/*
 * Collects the figures for one file load in memory (name, timings, record and item counts,
 * duplicates, result and error text) and writes them as one row through the _FileLoadLog_INSERT
 * stored procedure, or deletes a file's records through _DeleteFile. Callers fill the properties,
 * then call Save. Both database calls go through ExecuteStoredProc, which opens a fresh connection
 * from the string given to the constructor, so no connection is held between calls. The two
 * database methods catch every exception themselves and report failure through ErrorMessage and,
 * for Save, a false result. ToString renders the same figures as tab-aligned text, plus type-01
 * and type-99 record details when those were set.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data.SqlClient;
using System.Data;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.ICL;


/*
 *  This is an 'object' form of the information recorded to FileLoadLog each time a file is submitted.
 */

namespace MelsaRia.X9SQL.Import
{
    public class LoadStatistics : IDisposable
    {
        long m_nID;
        long m_nFileID;
        string m_strFileName;
        DateTime m_dtStart;
        DateTime m_dtEnd;
        /// <summary>
        /// ToString labels these three durations as seconds; they are stored and sent to the
        /// database exactly as the caller set them.
        /// </summary>
        int m_nOverallDuration;
        int m_nParseDuration;
        int m_nSaveDuration;
        int m_nFileRecordCount;
        int m_nRecordsSaved;
        /// <summary>
        /// Supplied by the caller; nothing in this class derives the rates from the counts and
        /// durations.
        /// </summary>
        int m_nRecordsSavedPerSecond;
        int m_nItemsSavedPerSecond;
        int m_nItemsSaved;
        int m_nNumOpsThisInstance;
        public int DuplicateItemCount { get; set; }
        ResultCode m_eResult;
        int m_nNumDupImages;
        string m_strErrorMessage;
        /// <summary>
        /// Connection string; each stored-procedure call opens and disposes its own connection with
        /// it.
        /// </summary>
        string m_strConn;
        /// <summary>
        /// Null until assigned; ToString lists its entries numbered from 1 only when it holds at
        /// least one.
        /// </summary>
        List<string> m_arDuplicateImages;

        /// <summary>
        /// Header and trailer record objects, set only through the write-only Record01 and Record99
        /// and read only by ToString; either may stay null, which drops its block from the text.
        /// </summary>
        X937Record01 m_o01;
        X937Record99 m_o99;
        bool m_bContainsForwardItems;
        bool m_bContainsReturnItems;

        /// <summary>
        /// Starts every counter at zero, both IDs at -1, Result at Success, and Start and End at
        /// the current local time, so a Save before any property is set still logs a successful
        /// load of near-zero length.
        /// </summary>
        public LoadStatistics(string strConn)
        {
            this.m_strConn = strConn;
            m_nID = -1;
            m_nFileID = -1;
            m_strFileName = "";
            m_dtStart = DateTime.Now;
            m_dtEnd = DateTime.Now;
            m_nOverallDuration = 0;
            m_nParseDuration = 0;
            m_nSaveDuration = 0;
            m_nFileRecordCount = 0;
            m_nRecordsSaved = 0;
            m_nItemsSaved = 0;
            m_nNumOpsThisInstance = 0;
            m_eResult = ResultCode.Success;
            m_strErrorMessage = "";

            m_nRecordsSavedPerSecond = 0;
            m_nItemsSavedPerSecond = 0;
            DuplicateItemCount = 0;
        }


        public long ID { get { return m_nID; } }
        public long FileID
        {
            get { return m_nFileID; }
            set { m_nFileID = value; }
        }
        /// <summary>
        /// When unset, returns a new empty list on each call without storing it, so adding to that
        /// list keeps nothing; assign a list first.
        /// </summary>
        public List<string> DuplicateImages
        {
            get
            {
                if (m_arDuplicateImages == null)
                {
                    return new List<string>();
                }
                else
                {
                    return m_arDuplicateImages;
                }
            }
            set { m_arDuplicateImages = value; }
        }
        public bool ContainsForwardItems
        {
            get { return m_bContainsForwardItems; }
            set { m_bContainsForwardItems = value; }
        }
        public bool ContainsReturnItems
        {
            get { return m_bContainsReturnItems; }
            set { m_bContainsReturnItems = value; }
        }

        /// <summary>
        /// Write-only; ToString is the only reader of these two records.
        /// </summary>
        internal X937Record01 Record01 { set { m_o01 = value; } }
        internal X937Record99 Record99 { set { m_o99 = value; } }

        public int DuplicateImageCount
        {
            get { return m_nNumDupImages; }
            set { m_nNumDupImages = value; }
        }
        public string FileName
        {
            get { return m_strFileName; }
            set { m_strFileName = value; }
        }
        public DateTime Start
        {
            get { return m_dtStart; }
            set { m_dtStart = value; }
        }
        public DateTime End
        {
            get { return m_dtEnd; }
            set { m_dtEnd = value; }
        }
        public int RecordsSavedPerSecond
        {
            get { return m_nRecordsSavedPerSecond; }
            set { m_nRecordsSavedPerSecond = value; }
        }
        public int ItemsSavedPerSecond
        {
            get { return m_nItemsSavedPerSecond; }
            set { m_nItemsSavedPerSecond = value; }
        }
        public int OverallDuration
        {
            get { return m_nOverallDuration; }
            set { m_nOverallDuration = value; }
        }
        public int ParseDuration
        {
            get { return m_nParseDuration; }
            set { m_nParseDuration = value; }
        }
        public int SaveDuration
        {
            get { return m_nSaveDuration; }
            set { m_nSaveDuration = value; }
        }
        public int FileRecordCount
        {
            get { return m_nFileRecordCount; }
            set { m_nFileRecordCount = value; }
        }
        public int RecordsSaved
        {
            get { return m_nRecordsSaved; }
            set { m_nRecordsSaved = value; }
        }
        public int ItemsSaved
        {
            get { return m_nItemsSaved; }
            set { m_nItemsSaved = value; }
        }
        public int NumberOfOperationsDuringInstance
        {
            get { return m_nNumOpsThisInstance; }
            set { m_nNumOpsThisInstance = value; }
        }
        public ResultCode Result
        {
            get { return m_eResult; }
            set { m_eResult = value; }
        }
        public string ErrorMessage
        {
            get { return m_strErrorMessage; }
            set { m_strErrorMessage = value; }
        }

        /// <summary>
        /// Deletes the given file's data through _DeleteFile; -1, the unset FileID value, is
        /// skipped. ExecuteStoredProc catches its own errors and its bool result is ignored here,
        /// so a failed delete only shows in ErrorMessage.
        /// </summary>
        public void PurgeFileRecords(long nFileID)
        {
            if (nFileID != -1)
            {
                try
                {
                    const string strSPName = "_DeleteFile";

                    List<SqlParameter> colParams = new List<SqlParameter>(1);
                    SqlParameter sp = null;
                    sp = new SqlParameter("@FileID", SqlDbType.BigInt); sp.Value = nFileID; colParams.Add(sp);
                    // false skips reading @nNewID and @nErr, which are not added to this call.
                    ExecuteStoredProc(strSPName, colParams, false);
                    colParams.Clear();
                }
                catch (Exception ex)
                {
                    m_strErrorMessage = ex.Message;
                }
            }

            return;
        }
        public bool Save()
        {
            bool bRV = false;
            try
            {
                const string strSPName = "_FileLoadLog_INSERT";

                List<SqlParameter> colParams = new List<SqlParameter>();
                SqlParameter sp = null;
                sp = new SqlParameter("@FileID", SqlDbType.BigInt); sp.Value = m_nFileID; colParams.Add(sp);
                sp = new SqlParameter("@FileName", SqlDbType.VarChar); sp.Value = m_strFileName; colParams.Add(sp);
	            // SQL Server smalldatetime keeps only minute precision, so the seconds of Start
	            // and End are rounded away when stored.
	            sp = new SqlParameter("@StartDttm", SqlDbType.SmallDateTime); sp.Value = m_dtStart; colParams.Add(sp);
                sp = new SqlParameter("@EndDttm", SqlDbType.SmallDateTime); sp.Value = m_dtEnd; colParams.Add(sp);
                sp = new SqlParameter("@OverallDuration", SqlDbType.Int); sp.Value = m_nOverallDuration; colParams.Add(sp);
                sp = new SqlParameter("@ParseDuration", SqlDbType.Int); sp.Value = m_nParseDuration; colParams.Add(sp);
                sp = new SqlParameter("@SaveDuration", SqlDbType.Int); sp.Value = m_nSaveDuration; colParams.Add(sp);
                sp = new SqlParameter("@FileRecordCount", SqlDbType.Int); sp.Value = m_nFileRecordCount; colParams.Add(sp);
                sp = new SqlParameter("@RecordsSaved", SqlDbType.Int); sp.Value = m_nRecordsSaved; colParams.Add(sp);
                sp = new SqlParameter("@ItemsSaved", SqlDbType.Int); sp.Value = m_nItemsSaved; colParams.Add(sp);
                sp = new SqlParameter("@NumOpsThisInstance", SqlDbType.Int); sp.Value = m_nNumOpsThisInstance; colParams.Add(sp);
                sp = new SqlParameter("@DupImageCount", SqlDbType.Int); sp.Value = m_nNumDupImages; colParams.Add(sp);
                sp = new SqlParameter("@DupItemCount", SqlDbType.Int); sp.Value = DuplicateItemCount; colParams.Add(sp);
                // The enum is sent as its name, e.g. Success, not as its number.
                sp = new SqlParameter("@Result", SqlDbType.VarChar); sp.Value = m_eResult.ToString(); colParams.Add(sp);
                sp = new SqlParameter("@ErrorMessage", SqlDbType.VarChar); sp.Value = m_strErrorMessage; colParams.Add(sp);
                sp = new SqlParameter("@RecordsSavedPerSecond", SqlDbType.Int); sp.Value = m_nRecordsSavedPerSecond; colParams.Add(sp);
                sp = new SqlParameter("@ItemsSavedPerSecond", SqlDbType.Int); sp.Value = m_nItemsSavedPerSecond; colParams.Add(sp);

	            // Output parameters read back by ExecuteStoredProc when bAppendParams is true;
	            // their names must match the lookups there.
	            sp = new SqlParameter("@nNewID", SqlDbType.BigInt); sp.Direction = ParameterDirection.Output; colParams.Add(sp); sp = null;
	            sp = new SqlParameter("@nErr", SqlDbType.Int); sp.Direction = ParameterDirection.Output; colParams.Add(sp); sp = null;

                bRV = ExecuteStoredProc(strSPName, colParams, true);

                colParams.Clear();
            }
            catch (Exception ex)
            {
                bRV = false;
	            m_strErrorMessage = "Exception encountered during BaseRecord.Save().  Message: " + ex.Message;
            }

            return bRV;
        }

        private bool ExecuteStoredProc(string strSPName, List<SqlParameter> colParams, bool bAppendParams)
        {
            bool bRV = false;
            try
            {
                //						Init the SP name, connection, and command objects
                SqlConnection conConnection = new SqlConnection(m_strConn);
                SqlCommand cmdProc = new SqlCommand(strSPName, conConnection);
                cmdProc.CommandType = CommandType.StoredProcedure;
	            cmdProc.CommandText = strSPName;

                foreach (SqlParameter p in colParams) { cmdProc.Parameters.Add(p); }

                // Open the connection
                conConnection.Open();

                SqlCommandEx.ExecuteNonQueryWithRetry(cmdProc, new SqlOptions());

                // Execution succeeded; without bAppendParams this is the final result.
                bRV = true;
                if (bAppendParams)
                {
                    // Only the first successful call sets the ID; later calls keep the value
                    // already held.
                    if (m_nID == -1)
                    {
			            m_nID = Convert.ToInt64(cmdProc.Parameters["@nNewID"].Value);
                    }

		            // A non-zero @nErr reports failure even though the command ran: @nErr 0 gives
		            // true, 1 gives false.
		            if ((Int32)cmdProc.Parameters["@nErr"].Value != 0)
		            {
                        bRV = false;
			            m_strErrorMessage = "Stored Proc returned an error.  (SP Name: " + strSPName + ")";
		            }
                    else
                    {
                        bRV = true;
                    }
                     
                }

                cmdProc.Dispose();
                conConnection.Dispose();
            }
            catch (System.Exception ex)
            {
                bRV = false;
	            m_strErrorMessage = "Exception encountered during LogLoadStats.ExecuteStoredProc().  Message: " + ex.Message;
            }

            return bRV;
        }

        /// <summary>
        /// Builds a multi-line, tab-separated report. The type-01 and type-99 blocks appear only
        /// when those records were set, and the duplicate image list appears only when it holds
        /// entries.
        /// </summary>
        public override string ToString()
        {
            StringBuilder strDisplay = new StringBuilder();

            strDisplay.AppendFormat("File:\t\t{0}", m_strFileName);
            strDisplay.Append(Environment.NewLine);

            strDisplay.AppendFormat("n:\t\t{0}", m_nFileID.ToString());
            strDisplay.Append(Environment.NewLine);

            strDisplay.AppendFormat("Result:\t{0}", m_eResult.ToString());
            strDisplay.Append(Environment.NewLine);
            strDisplay.Append(Environment.NewLine);

            if (m_o01 != null)
            {
                strDisplay.AppendFormat("Origin Name:\t{0}", m_o01.ImmediateOriginName.ToString());
                strDisplay.Append(Environment.NewLine);

                strDisplay.AppendFormat("Origin RT:\t{0}", m_o01.ImmediateOriginRoutingNumber.ToString());
                strDisplay.Append(Environment.NewLine);
            }

            if (m_o99 != null)
            {
                // The total amount is shown through the record's own display formatting for that
                // field, not as a raw value.
                strDisplay.AppendFormat("Total Amt:\t{0}", m_o99.DisplayFormattedData((int)X937Record99Field.FileTotalAmount).ToString());
                strDisplay.Append(Environment.NewLine);
                int nVal = Convert.ToInt32(m_o99.CashLetterCount);
                strDisplay.AppendFormat("Cash Letter Count:\t{0}", nVal.ToString());
                strDisplay.Append(Environment.NewLine);
                nVal = Convert.ToInt32(m_o99.TotalItemCount);
                strDisplay.AppendFormat("Item Count:\t{0}", nVal.ToString());
                strDisplay.Append(Environment.NewLine);
                // The duplicate item count is printed only inside the trailer block, so it is
                // absent when Record99 was never set.
                strDisplay.AppendFormat("UpdateIsDuplicate Item Count:\t{0}", DuplicateItemCount);
                strDisplay.Append(Environment.NewLine);
            }

            strDisplay.AppendFormat("Forward Items Present:\t{0}", GetBoolDesc(m_bContainsForwardItems));
            strDisplay.Append(Environment.NewLine);
            strDisplay.AppendFormat("Return Items Present:\t{0}", GetBoolDesc(m_bContainsReturnItems));
            strDisplay.Append(Environment.NewLine);
            strDisplay.Append(Environment.NewLine);

            strDisplay.AppendFormat("Overall Duration:\t{0} seconds", m_nOverallDuration);
            strDisplay.Append(Environment.NewLine);
            strDisplay.AppendFormat("Parse:\t\t{0} seconds", ParseDuration);
            strDisplay.Append(Environment.NewLine);
            strDisplay.AppendFormat("Save:\t\t{0} seconds", SaveDuration);
            strDisplay.Append(Environment.NewLine);
            strDisplay.Append(Environment.NewLine);

            strDisplay.AppendFormat("Records in File:\t{0}", m_nFileRecordCount);
            strDisplay.Append(Environment.NewLine);
            strDisplay.AppendFormat("Records Inserted:\t{0}", m_nRecordsSaved);
            strDisplay.Append(Environment.NewLine);
            strDisplay.AppendFormat("Items Inserted:\t{0}", m_nItemsSaved);
            strDisplay.Append(Environment.NewLine);
            strDisplay.Append(Environment.NewLine);

            strDisplay.AppendFormat("Recs Saved/Sec:\t{0}", m_nRecordsSavedPerSecond);
            strDisplay.Append(Environment.NewLine);
            strDisplay.AppendFormat("Items Saved/Sec:\t{0}", m_nItemsSavedPerSecond);
            strDisplay.Append(Environment.NewLine);
            strDisplay.AppendFormat("Error Message:\t{0}", this.ErrorMessage);
            strDisplay.Append(Environment.NewLine);

            // Entries are numbered from 1, e.g. two IDs print as a '1.' line and a '2.' line under
            // the heading.
            if (m_arDuplicateImages != null && m_arDuplicateImages.Count > 0)
            {
                strDisplay.Append(Environment.NewLine);
                strDisplay.Append("\tUpdateIsDuplicate Image Details:");
                strDisplay.Append(Environment.NewLine);
                int n = 0;
                foreach (string strID in m_arDuplicateImages)
                {
                    n++;
                    strDisplay.AppendFormat("\t  {0}. {1}", n.ToString(), strID);
                    strDisplay.Append(Environment.NewLine);
                }
            }

            return strDisplay.ToString();
        }
        private string GetBoolDesc(bool bValue)
        {
            if (bValue) { return "YES"; } else { return "NO"; }
        }


        #region IDisposable Members
        /// <summary>
        /// Only suppresses finalization; the class holds no open connection between calls, so there
        /// is nothing else to release.
        /// </summary>
        public void Dispose()
        {
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
