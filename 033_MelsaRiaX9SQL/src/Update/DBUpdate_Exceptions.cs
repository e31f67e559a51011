/*
 * Loads a CSV file of return exceptions and parses and validates each row into a ReturnException.
 * Each row becomes an UPDATE of item status, return reason and manual return routing number in
 * _X937_25_Item. ReturnExceptions holds the list, connection and logger; LoadExceptionList must
 * fill the list before UpdateDatabase, which refuses an empty or unloaded list and runs all rows
 * in one transaction. A row finds its items by the bundle key (routing number, business date,
 * sequence number), by the payor endorsement on the item's highest-numbered internal addendum C
 * record, or by both. One bad row stops the whole load.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Update
{
    public class ReturnException
    {
        /// <summary>
        /// Read from the status column as an integer, so 0 is UpdateOnly, 1 MarkForReview and 2
        /// MarkForReturn. GetUpdateSQL maps the last two to EItemStatus values, and UpdateOnly
        /// writes no status.
        /// </summary>
        public enum EStatus : int
        {
            UpdateOnly,
            MarkForReview,
            MarkForReturn,
        }

        /// <summary>
        /// Each value is the zero-based CSV column of its field, so columns run: routing number,
        /// business date, sequence number, payor date, payor sequence, status, reason, return
        /// routing number. Count (8) is the required column total and also marks "no field yet" in
        /// error messages.
        /// </summary>
        private enum EField
        {
            ECEInstitionRoutingNum,
            ECEBusinessDate,
            ECESequenceNum,
            PayorBusinessDate,
            PayorSequenceNum,
            Status,
            ReturnReason,
            ReturnRoutingNum,
            Count
        }

        /// <summary>
        /// Backing store for ReturnReason; holds null instead of a blank string.
        /// </summary>
        private string m_ReturnReason = null;

        public string ECEInstitutionRoutingNum { get; set; }
        public DateTime? ECEBusinessDate { get; set; }
        public string ECESequenceNum { get; set; }
        public DateTime? PayorBusinessDate { get; set; }
        public string PayorSequenceNum { get; set; }
        public EStatus Status { get; set; }
        /// <summary>
        /// A blank reason reads as null; a longer one is kept, so Validate rejects it.
        /// </summary>
        public string ReturnReason
        {
            get
            {
                if (m_ReturnReason == null ||
                    m_ReturnReason.Trim() == "")
                {
                    return null;
                }
                else
                {
                    return m_ReturnReason;
                }
            }
            set
            {
                if (value == null ||
                    value.Trim() == "")
                {
                    m_ReturnReason = null;
                }
                else
                {
                    m_ReturnReason = value;
                }
            }
        }

        public string ReturnRoutingNum { get; set; }

        /// <summary>
        /// Callers trim the line first, so indented comment lines are also recognised; a null
        /// string throws.
        /// </summary>
        public bool IsComment(string str)
        {
            return str.StartsWith("--");
        }

        public void ParseCSV(string str)
        {
            // Starting at Count means a failure before any field is read, such as a comment or a
            // wrong column count, is reported as "Count".
            EField eCurrentField = EField.Count;

            try
            {
                if (IsComment(str))
                {
                    throw new Exception("Cannot parse a comment");
                }

                // Double quotes are stripped everywhere and then every comma splits, so a quoted
                // value containing a comma turns into two fields and fails the count check below.
                string[] strFields = str.Replace("\"", "").Split(",".ToCharArray());

                for (int i = 0; i < strFields.Length; i++)
                {
                    strFields[i] = strFields[i].Trim();
                }

                // A valid row has exactly seven commas. For example, six commas give 7 fields and
                // the row is rejected with "CSV has 7 and expected 8".
                if (strFields.Length != (int)EField.Count)
                {
                    throw new Exception(string.Format("CSV line does not have the correct number of fields. CSV has {0} and expected {1}.",
                                            strFields.Length, (int)EField.Count));
                }

                // eCurrentField is set before each read so the catch can name the column whose
                // conversion failed.
                eCurrentField = EField.ECEInstitionRoutingNum;
                ECEInstitutionRoutingNum = strFields[(int)eCurrentField];
                eCurrentField = EField.ECEBusinessDate;
                ECEBusinessDate = ICL.X9SQLField.ToDateTime(strFields[(int)eCurrentField], true);

                eCurrentField = EField.ECESequenceNum;
                ECESequenceNum = strFields[(int)eCurrentField];
                eCurrentField = EField.PayorBusinessDate;
                PayorBusinessDate = ICL.X9SQLField.ToDateTime(strFields[(int)eCurrentField], true);

                eCurrentField = EField.PayorSequenceNum;
                PayorSequenceNum = strFields[(int)eCurrentField];
                // Fields are read by enum index, not in assignment order, so the return routing
                // number comes from the last column even though it is assigned before status.
                eCurrentField = EField.ReturnRoutingNum;
                ReturnRoutingNum = strFields[(int)eCurrentField];
                eCurrentField = EField.Status;
                Status = (EStatus)strFields[(int)eCurrentField].ToInteger();
                eCurrentField = EField.ReturnReason;
                // Goes through the property, so a blank column is stored as null.
                ReturnReason = strFields[(int)eCurrentField];
            }
            catch (Exception ex)
            {
                // The original message is kept but its exception object is dropped, e.g. "Unable
                // to parse row. PayorBusinessDate - ...".
                throw new Exception(string.Format("Unable to parse row. {0} - {1}.", eCurrentField, ex.Message));
            }
        }

        /// <summary>
        /// The bundle key needs all three parts; a row missing any of them can still qualify
        /// through the payor key.
        /// </summary>
        public bool HaveECEKey()
        {
            if (!string.IsNullOrEmpty(ECEInstitutionRoutingNum) &&
                ECEBusinessDate.HasValue &&
                !string.IsNullOrEmpty(ECESequenceNum))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// The payor key uses only the endorsement date and sequence number; no routing number is
        /// part of it.
        /// </summary>
        public bool HavePayorKey()
        {
            return (PayorBusinessDate.HasValue &&
                    !string.IsNullOrEmpty(PayorSequenceNum));
        }

        /// <summary>
        /// Run after ParseCSV. Every failure is rewrapped with the field being checked, and the key
        /// and status checks report ReturnReason because that was the last field set.
        /// </summary>
        public void Validate()
        {
            EField eCurrentField = EField.Count;
            try
            {
                eCurrentField = EField.ECEInstitionRoutingNum;
                X9Update.ValidateRoutingNumber(ECEInstitutionRoutingNum);

                eCurrentField = EField.ReturnRoutingNum;
                X9Update.ValidateRoutingNumber(ReturnRoutingNum);

                eCurrentField = EField.ReturnReason;
                // Blank reasons are already null through the property, so only a reason of two or
                // more characters fails here.
                if (!string.IsNullOrEmpty(ReturnReason) && ReturnReason.Length != 1)
                {
                    throw new Exception("Field must be empty or have a length of 1");
                }

                // Without at least one complete key, GetUpdateSQL would have nothing to put after
                // WHERE.
                if (!HaveECEKey() &&
                    !HavePayorKey())
                {
                    throw new Exception("ECE and Payor Key information is incomplete");
                }

                // An UpdateOnly row changes no status, so it must carry a reason or a routing
                // number. GetUpdateSQL still writes both columns, storing null for whichever is
                // absent.
                if (Status == EStatus.UpdateOnly &&
                    (string.IsNullOrEmpty(ReturnReason) &&
                     string.IsNullOrEmpty(ReturnRoutingNum)))
                {
                    throw new Exception("Status, return reason or return routing number must be set");
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Field in row is invalid. {0} - {1}.", eCurrentField, ex.Message));
            }
        }

        /// <summary>
        /// Builds one UPDATE ... FROM statement, doubling single quotes in string values so they
        /// stay inside their SQL literals. For a MarkForReturn row with reason A, a return routing
        /// number and only the payor key, the result sets ItemStatus to the MarkForReturn value,
        /// MarkedForReturnReason = 'A' and ManualReturnRoutingNum. Its WHERE filters on
        /// Payor.EndorsingBankDt and Payor.EndorsingSeqNum plus the status filter.
        /// </summary>
        public string GetUpdateSQL()
        {
            StringBuilder sb = new StringBuilder();

            // MarkForReturn =1
            // MarkForReview =3

            StringBuilder sbFirstSet = new StringBuilder();
            if (Status == EStatus.MarkForReturn)
            {
                sbFirstSet.AppendFormat("ItemStatus = {0}", ((int)EItemStatus.MarkForReturn));
            }
            else if (Status == EStatus.MarkForReview)
            {
                sbFirstSet.AppendFormat("ItemStatus = {0}", ((int)EItemStatus.MarkForReview));
            }

            // The separator is added only when a status was written, since UpdateOnly leaves the
            // builder empty at this point.
            if (sbFirstSet.Length > 0)
            {
                sbFirstSet.Append(", ");
            }

            // The reason column is always assigned, so a row without a reason clears any reason
            // already stored.
            if (ReturnReason == null)
            {
                sbFirstSet.Append("MarkedForReturnReason = null");
            }
            else
            {
                sbFirstSet.AppendFormat("MarkedForReturnReason = '{0}'", ReturnReason.Replace("'", "''"));
            }

            // The reason clause was just appended, so this comma is always added.
            if (sbFirstSet.Length > 0)
            {
                sbFirstSet.Append(", ");
            }

            // Likewise, a missing routing number clears the stored manual return routing number.
            if (ReturnRoutingNum == null)
            {
                sbFirstSet.AppendFormat("ManualReturnRoutingNum = null");
            }
            else
            {
                sbFirstSet.AppendFormat("ManualReturnRoutingNum = '{0}'", ReturnRoutingNum.Replace("'", "''"));
            }

            sb.AppendFormat("UPDATE _X937_25_Item SET {0}", sbFirstSet.ToString());
            sb.Append("\nFROM _X937_25_Item AS I");
            sb.Append("\n\tINNER JOIN _X937_20_Bundle AS B ON B.BundleID = I.BundleID");
            // FindPayor picks the highest AddendCID among each item's internal addendum C records,
            // and Payor joins back to read that record's endorsement fields. The left joins keep
            // items without such a record; their payor columns are then null and cannot match a
            // payor key.
            sb.Append("\n\tLEFT OUTER JOIN (SELECT MAX(AddendCID) AS AddendCID, ItemID FROM _X937_28_AddendumC WHERE IsInternal=1 GROUP BY ItemId) AS FindPayor ON FindPayor.ItemID = I.ItemID");
            sb.Append("\n\tLEFT OUTER JOIN (SELECT AddendCID, EndorsingSeqNum, EndorsingRoutingNum, EndorsingBankDt  FROM _X937_28_AddendumC) AS Payor ON Payor.AddendCID = FindPayor.AddendCID");
            sb.Append("\nWHERE ");

            if (HaveECEKey())
            {
                // Dates are written with ToShortDateString, which follows the current culture's
                // short date format, and compared as string literals.
                sb.AppendFormat("B.BusinessDt = '{0}'", ECEBusinessDate.Value.ToShortDateString());
                sb.AppendFormat("AND B.SequenceNum = '{0}'", ECESequenceNum.Replace("'", "''"));
                sb.AppendFormat("AND B.InstRoutingNum = '{0}'", ECEInstitutionRoutingNum.Replace("'", "''"));
            }

            // When both keys are present, both conditions must hold for an item to match.
            if (HaveECEKey() && HavePayorKey())
            {
                sb.Append(" AND ");
            }

            if (HavePayorKey())
            {
                sb.AppendFormat("Payor.EndorsingBankDt = '{0}'", PayorBusinessDate.Value.ToShortDateString());
                sb.AppendFormat("AND Payor.EndorsingSeqNum = '{0}'", PayorSequenceNum.Replace("'", "''"));
            }

            // Only items still Normal or MarkForReview are changed; items in any other status are
            // left as they are.
            sb.AppendFormat(" AND (I.ItemStatus = {0} OR I.ItemStatus = {1})", (int)EItemStatus.Normal, (int)EItemStatus.MarkForReview);

            return sb.ToString();
        }
    }

    public class ReturnExceptions
    {
        public List<ReturnException> ExceptionList { get; set; }
        /// <summary>
        /// Reads and writes the connection string of Conn, so it relies on the constructor having
        /// created Conn.
        /// </summary>
        public string DBConnection { get { return Conn.ConnectionString; } set { Conn.ConnectionString = value; } }
        public ConnectionInfo Conn { get; set; }
        /// <summary>
        /// LoadExceptionList creates this when unset; UpdateDatabase uses it without creating it.
        /// </summary>
        public DBLogger Log { get; set; }

        public ReturnExceptions()
        {
            Conn      = new ConnectionInfo();
        }

        /// <summary>
        /// Replaces the list with the file's rows. The first bad row throws with its row number,
        /// and the rows parsed before it stay in ExceptionList.
        /// </summary>
        public void LoadExceptionList(string strFile)
        {
            StreamReader sr = null;

            try
            {
                Benchmark benchmark = new Benchmark();
                if (Log == null)
                {
                    Log = new DBLogger("Exception List " + Path.GetFileName(strFile));
                }

                if (!File.Exists(strFile))
                {
                    throw new Exception(string.Format("Exception file does not exist. {0}", strFile));
                }

                if (ExceptionList == null)
                {
                    ExceptionList = new List<ReturnException>();
                }
                else
                {
                    ExceptionList.Clear();
                }

                sr = File.OpenText(strFile);
                // nRow counts every line read, comments and blanks included, so it equals the
                // file's 1-based line number.
                int nRow = 0;
                while (sr.EndOfStream==false)
                {
                    string strLine = "";

                    try
                    {
                        strLine = sr.ReadLine().Trim();
                        nRow++;
                        // Omit comments and empty lines

                        ReturnException el     = new ReturnException();
                        // Both skips sit inside the try, so a comment or blank line never raises
                        // an error or adds a row.
                        if (el.IsComment(strLine)) { continue; }
                        if (string.IsNullOrEmpty(strLine)) { continue; }
                        el.ParseCSV(strLine);
                        el.Validate();
                        ExceptionList.Add(el);
                    }
                    catch (Exception ex)
                    {
                        // The failing line's text is stored on the logger so the outer catch's
                        // error entry carries it.
                        Log.TechyInfo = strLine;
                        throw new Exception(string.Format("Error in row {0}. {1}", nRow, ex.Message));
                    }
                }

                // A file holding only comments or blank lines is treated as an error.
                if (ExceptionList.Count == 0)
                {
                    throw new Exception("Exception list is empty");
                }

                Log.Benchmark = benchmark.Duration;
                Log.LogInformationMessage("Loaded exception file with no errors");
            }
            catch (Exception ex)
            {
                Log.LogErrorMessage(ex);
                throw;
            }
            finally
            {
                if (sr != null)
                {
                    sr.Close();
                    sr.Dispose();
                }
            }
        }

        /// <summary>
        /// Runs each row's statement on one data context after Conn.BeginTransaction, calls
        /// EndTransaction(true) only after every row has run, and logs how many rows matched at
        /// least one item.
        /// </summary>
        public void UpdateDatabase()
        {
            if (ExceptionList == null || ExceptionList.Count == 0)
            {
                throw new Exception("Exception list not loaded");
            }

            try
            {
                Log.LogInformationMessage("Updating exception items...");
                Benchmark benchmarkOverall = new Benchmark();
                Conn.BeginTransaction();
                X9SQLDataContext dc = DBHelper.GetContext(Conn);
                bool bFirst = true;

                int nRow = 0;
                int nCount = 0;
                foreach (ReturnException el in ExceptionList)
                {
                    // Only the first row's SQL is traced before execution; every row is also
                    // traced with its timing after it runs.
                    if (bFirst)
                    {
                        DBHelper.TraceSQL(DBConnection, "ExceptionUpdate", el.GetUpdateSQL(), EAuditType.Export, null);
                        bFirst = false;
                    }
                    Benchmark benchmarkRow = new Benchmark();
                    // GetUpdateSQL depends only on the row's properties, so its three calls per
                    // row return the same text.
                    int nItemsUpdated = dc.ExecuteCommand(el.GetUpdateSQL());
                    DBHelper.TraceSQLBenchmark(DBConnection, "ExceptionUpdate", el.GetUpdateSQL(), EAuditType.Export, benchmarkRow);
                    // nRow counts rows that matched at least one item and nCount the total items
                    // changed; only nRow appears in the log.
                    if (nItemsUpdated != 0)
                    {
                        nRow++;
                        nCount += nItemsUpdated;
                    }
                }

                Conn.EndTransaction(true);
                Log.Benchmark = benchmarkOverall.Duration;
                Log.LogInformationMessage(string.Format("Processed {0} of {1} return exceptions.", nRow, ExceptionList.Count));
            }
            catch (Exception ex)
            {
                Log.LogErrorMessage(ex);
                // If ending the transaction fails, that error is logged but not thrown, so the
                // caller sees the original exception.
                try
                {
                    Conn.EndTransaction(false);
                }
                catch (Exception ex2)
                {
                    Log.LogErrorMessage(ex2);
                }
                throw;
            }
        }
    }
}
