/*
 * Imports suspect items for review and changes their review status. Import reads comma-separated
 * pick list files and joins the first three columns of each row into one pick list reference. It
 * finds the matching item or return item through a stored procedure, inserts an ItemSuspect row
 * and, when the wanted status is not WaitingForReview, updates that row at once. Review retrieval
 * first reserves items inside a transaction, then reads their full details on a separate
 * connection. The user ID is read once at construction, and import paths report through one shared
 * DBLogger whose file ID, subject and technical info each import sets.
 */
using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Linq;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// X9 Suspect is similar to ICL Update operations but they are not held back for approval. They are handled as directed on a
    /// Suspect item by item basis.
    /// </summary>
    public class X9Suspect
    {
        public string DBConnectionString { get; set; }
        /// <summary>
        /// Shared by every method; each import sets its FileID, Subject and TechyInfo before
        /// logging, so messages carry the context of the most recent import.
        /// </summary>
        private DBLogger m_Log = null;
        private int UserID { get; set; }

        /// <summary>
        /// Looks up the current user once through X9User; that ID is passed to every suspect insert
        /// and status update this instance makes.
        /// </summary>
        public X9Suspect(string strConnection)
        {
            DBConnectionString = strConnection;
            m_Log = new DBLogger();

            X9User x9U = new X9User(strConnection);
            this.UserID = x9U.CurrentUser.UserID;
        }

        /// <summary>
        /// At least one of the two IDs must be given. The query receives a connection that is not
        /// opened here, and no transaction.
        /// </summary>
        public Query.ItemSuspectDetail GetItemSuspectDetail(long? nItemID, long? nReturnItemID, ESuspectType eType)
        {
            Query.ItemSuspectDetail item = null;

            if (!nItemID.HasValue && !nReturnItemID.HasValue)
                throw new Exception("Cannot get item supect inp. Item not set.");

            using (SqlConnection dbConnection = new SqlConnection(DBConnectionString))
            {
                Query.ItemSuspectDetailQuery query = new Query.ItemSuspectDetailQuery { ConnectionString = DBConnectionString };
                item = query.GetItemSuspectDetail(dbConnection, null, nItemID, nReturnItemID, eType);
            }

            return item;
        }

        /// <summary>
        /// Reserves a single item and returns its detail. It returns null when nothing was reserved
        /// or when that item's details could not be read.
        /// </summary>
        public Query.ItemSuspectDetail GetNextItemForReview(int nSeconds, long? nFileID, ESuspectType eType)
        {
            List<Query.ItemSuspectDetail> items = GetNextItemForReview(nSeconds, nFileID, eType, 1);
            if (items != null && items.Count >= 1)
                return items[0];

            return null;
        }

        /// <summary>
        /// Returns null only when the reservation query returned null. Otherwise it returns a list
        /// that can be shorter than the reserved one, because items whose details come back null
        /// are dropped.
        /// </summary>
        public List<Query.ItemSuspectDetail> GetNextItemForReview(int nSeconds, long? nFileID, ESuspectType eType, int nItems)
        {
            //reservation is time dependent thus we need both in the same txn context.
            List<Query.ItemSuspectDetail> items = ReserveNextItemForReview(nSeconds, nFileID, eType, nItems);
            if (items == null)
                return null;

            // we now need the complete details that has not yet been stored in ItemSuspect
            List<Query.ItemSuspectDetail> suspects = new List<Query.ItemSuspectDetail>();
            using (SqlConnection dbConnection = new SqlConnection(DBConnectionString))
            {
                // Details are read on a fresh connection after the reservation transaction has
                // ended, and each read runs without a transaction.
                Query.ItemSuspectDetailQuery detailQuery = new Query.ItemSuspectDetailQuery();
                detailQuery.ConnectionString = DBConnectionString;

                foreach (Query.ItemSuspectDetail suspect in items)
                {
                    Query.ItemSuspectDetail detail = detailQuery.GetItemSuspectDetail(dbConnection, null, suspect.ItemID, suspect.ReturnItemID, eType);
                    if (detail != null)
                        suspects.Add(detail);
                }
            }

            return suspects;
        }

        /// <summary>
        /// Does the same lookup as GetItemSuspectDetail, but without its check that at least one ID
        /// is given.
        /// </summary>
        public Query.ItemSuspectDetail GetItemForReview(int nSeconds, long? nItemID, long? nReturnItemID, ESuspectType eType)
        {
            Query.ItemSuspectDetail item = null;
            using (SqlConnection dbConnection = new SqlConnection(DBConnectionString))
            {
                Query.ItemSuspectDetailQuery query = new Query.ItemSuspectDetailQuery { ConnectionString = DBConnectionString };
                item = query.GetItemSuspectDetail(dbConnection, null, nItemID, nReturnItemID, eType);
            }
            return item;
        }

        /// <summary>
        /// Runs the reservation query on an opened connection inside one transaction. The
        /// transaction is committed unless an exception is caught while handling the reserved
        /// items; then it is rolled back and the error logged, and the items list is returned
        /// either way.
        /// </summary>
        private List<Query.ItemSuspectDetail> ReserveNextItemForReview(int nSeconds, long? nFileID, ESuspectType eType, int nItems)
        {
            List<Query.ItemSuspectDetail> items = null;

            bool bSuccess = false;
            using (SqlConnection dbConnection = new SqlConnection(DBConnectionString))
            {
                dbConnection.Open();
                using (System.Data.SqlClient.SqlTransaction Txn = dbConnection.BeginTransaction())
                {
                    // Create ItemSuspectDetail recordset
                    Query.ItemSuspectDetailQuery detailQuery = new Query.ItemSuspectDetailQuery();
                    detailQuery.ConnectionString = DBConnectionString;

                    items = detailQuery.ReserveNextItemForReview(dbConnection, Txn, eType, nItems, nFileID);
                    if (items != null)
                    {
                        try
                        {
                            // The data context shares the already opened connection and is bound
                            // to the same transaction for each reserved item.
                            using (X9RetryDataContext dc = new X9RetryDataContext(dbConnection))
                            {
                                foreach (Query.ItemSuspectDetail item in items)
                                {
                                    dc.Transaction = Txn;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Here the flag marks a failure: true selects the Rollback branch
                            // below.
                            bSuccess = true;
                            m_Log.LogErrorMessage(ex, "Unable to reserve items.");
                        }
                    }

                    // commit all
                    if (bSuccess)
                        Txn.Rollback();
                    else
                        Txn.Commit();
                }
            }

            return items;
        }


        /// <summary>
        /// Load the first 3 columns of the reference file. Used to determine whether or not an item has already been added
        /// when multiple input files (first and second pass) are being imported.
        /// </summary>
        public List<long> LoadPickListRefs(string filename)
        {
            List<long> pickListReferences = new List<long>();

            try
            {
                // A missing or empty filename gives an empty list rather than an error.
                if (!string.IsNullOrEmpty(filename) && File.Exists(filename))
                {
                    using (StreamReader reader = axFile.GetStreamReader(filename))
                    {
                        while (!reader.EndOfStream)
                        {
                            string[] fields = reader.ReadLine().Split(',');
                            // Rows need at least four columns and shorter rows are skipped; only
                            // the first three columns form the reference.
                            if (fields.Length > 3)
                                pickListReferences.Add(GetPickListRef(fields[0].ToInteger(), fields[1].ToInteger(), fields[2].ToInteger()));
                        }
                    }
                }
            }
            catch (Exception x)
            {
                // A read or parse failure is logged, and the references gathered before it are
                // still returned.
                m_Log.LogErrorMessage(x, string.Format("Error reading pick list refs for {0}", Path.GetFileName(filename)));
            }

            return pickListReferences;
        }

        /// <summary>
        /// Finds the item and insert it into the database for future review
        /// </summary>
        /// <param name="nPickListRef">Combining the 3 pick list numbers without the channel</param>
        public ResultCode FindAndInsertSuspect(long nFileRef, long nPickListRef, string sFields, ESuspectType eType, ESuspectStatus eStatus)
        {
            ResultCode rc = ResultCode.Success;

            try
            {
                long? nBundleID = null, nItemID = null, nCLID = null, nReturnItemID = null;
                int? nChannelID = null;
                long? nFileID = null;

                // FindItem fills the IDs through ref parameters from the pick list reference. It
                // is true when an item or return item ID above zero came back.
                if (FindItem(nFileRef, nPickListRef, ref nBundleID, ref nItemID, ref nReturnItemID, ref nCLID, ref nChannelID, ref nFileID))
                {
                    // InsertSuspect always inserts with WaitingForReview, so any other requested
                    // status is applied right after by a status update that does not require a
                    // reservation.
                    InsertSuspect(eType, nBundleID.Value, nItemID, nReturnItemID, nCLID, nFileID, nChannelID, sFields, UserID);
                    if (eStatus != ESuspectStatus.WaitingForReview)
                        UpdateSuspectStatus(nItemID, nReturnItemID, eType, eStatus, false);
                }
                else
                    rc = ResultCode.ItemNotFound;
            }
            catch (Exception ex)
            {
                // An error whose message contains SQL Server's duplicate key text becomes
                // SuspectExists and is not logged. Any other error is logged and reported as
                // ItemNotFound.
                if (ex.Message.Contains("Cannot insert duplicate key row"))  // in class ItemSupect
                    rc = ResultCode.SuspectExists;  // we don't want to add the same type twice
                else
                {
                    rc = ResultCode.ItemNotFound;
                    m_Log.LogErrorMessage(ex, "Each type of suspect can only be added once.");
                }
            }

            return rc;
        }

        /// <summary>
        /// Find Suspects by comparing the contents of the first pass pick list file with the contents of the second pass pick list file.
        /// </summary>
        /// <param name="filename">The path to the pick list file used during the second scan pass.</param>
        /// <param name="filenameFirstPass">The path to the pick list file used during the first scan pass.</param>
        /// <param name="nFileRef">The reference of the file the pick list files were generated from.</param>
        public ResultCode ImportTiffSuspects(string filename, string filenameFirstPass, long nFileRef)
        {
        	//note the second pick list file will supercede the first pass.
            ResultCode rcResult = ResultCode.Success;

            int nAutoAdjust = 0;
            int nWaiting = 0;
        	int nIdentical = 0;

            try
            {
                Benchmark bench1 = new Benchmark();

                m_Log.TechyInfo = string.Format("{0} {1}", Path.GetFileName(filename), Path.GetFileName(filenameFirstPass));
                m_Log.FileID = nFileRef;
                m_Log.Subject = string.Format("Tiff {0}", X9Common.DisplayFileName(filename));

        		// Optimize the import into two phases
        		// Phase 1. Get all pick list refs into a list for each pass.
                List<long> firstPassSheetRef = LoadPickListRefs(filenameFirstPass);
                List<long> secondPassSheetRef = LoadPickListRefs(filename);
                // The import stops early only when both files give no references; with one pass
                // empty, both phases still run.
                if (firstPassSheetRef.Count == 0 && secondPassSheetRef.Count == 0)
                {
                    m_Log.LogInformationMessage("No Tiff suspects.");
                    return ResultCode.Success;
                }

                // Each first-pass reference is searched linearly in the second-pass list, so this
                // phase takes time proportional to the product of the two list sizes.
                foreach (long nFirstPassRef in firstPassSheetRef)
                {
    				bool found = false;
                    foreach (long nSecondPassRef in secondPassSheetRef)
                    {
                        if (nFirstPassRef == nSecondPassRef)
                        {
        					found = true;
                            nIdentical++;
                            break;
                        }
                    }

        			// Example: with a first pass of {A, B, C} and a second pass of {B, C, D}, A is
        			// inserted here as AutoAdjust and B and C count as identical. Phase 2 then
        			// inserts B, C and D as WaitingForReview.
        			if (!found)
        			{
                        // this item was only scanned the first time and not the second. We need to autoadjercorrect it later and not present it for review.
                        if (FindAndInsertSuspect(nFileRef, nFirstPassRef, "", ESuspectType.Iqa, ESuspectStatus.AutoAdjust) == ResultCode.Success)
                            nAutoAdjust++;
        			}
                }

                // Phase 2. second pass, import into the system and mark them as found so that they can be reviewed.
                foreach (long nSecondPassRef in secondPassSheetRef)
                {
                    // Find the item, insert it as a review (found)
                    if (FindAndInsertSuspect(nFileRef, nSecondPassRef, "", ESuspectType.Iqa, ESuspectStatus.WaitingForReview) == ResultCode.Success)
                        nWaiting++;
                }

                m_Log.Benchmark = bench1.Duration;
                // The logged total counts a reference found in both passes once; with the example
                // above it is 3 + 3 - 2 = 4. A duplicate within one file is counted each time it
                // appears.
                m_Log.LogInformationMessage(string.Format("Successfully imported {0} tiff suspects ({1} AutoAdjust and {2} WaitingForReview). {3}",
            	                                          firstPassSheetRef.Count + secondPassSheetRef.Count - nIdentical, nAutoAdjust, nWaiting, bench1.Duration));
            }
            catch (Exception ex)
            {
                rcResult = ResultCode.UnknownError;
                m_Log.LogErrorMessage(ex, string.Format("Error importing tiff suspects. Pass1 {0}, Pass2 {1}", filenameFirstPass, filename));
            }

            return rcResult;

        }

        /// <summary>
        /// Import the NistCsvParse resulkt found in PrevexMicrIqaFPEResults.txt
        /// </summary>
        public ResultCode ImportSuspects(string filename, string filenameFirstPass, long nFileRef, EValidationMode mode)
        {
            ResultCode rcResult = ResultCode.Success;

            int nLines = 0;
            m_Log.FileID = nFileRef;
            m_Log.TechyInfo = string.Format("{0}", Path.GetFileName(filename), Path.GetFileName(filenameFirstPass));
            m_Log.Subject = string.Format("{0} {1}", mode, X9Common.DisplayFileName(filename));

            ESuspectType eType = ESuspectType.Unknown;
            m_Log.LogInformationMessage(string.Format("Importing {0} supsects...", mode));

            // Only the main file is checked for existence. In Tiff mode a missing first-pass file
            // just yields an empty reference list.
            if (!File.Exists(filename))
            {
                m_Log.LogErrorMessage(string.Format("Unable to import {0} suspects. File does not exist.", mode));
                return ResultCode.FileDoesNotExist;
            }

            if (mode == EValidationMode.Tiff)
            {
                return ImportTiffSuspects(filename, filenameFirstPass, nFileRef);
            }

            try
            {
                Benchmark bench1 = new Benchmark();

                int nIqa = 0, nMicr = 0;

                string fields;
                using (StreamReader reader = axFile.GetStreamReader(filename))
                {
                    while (!reader.EndOfStream)
                    {
                        string data = reader.ReadLine();
                        string[] results = data.Split(',');
                        // Rows with three or fewer columns are ignored and are not counted in
                        // nLines.
                        if (results.Length > 3)
                        {
                            nLines++;

                            // Pick List Ref is the combination of the first 3 fields
                            long nPickListRef = GetPickListRef(results[0].ToInteger(), results[1].ToInteger(), results[2].ToInteger());

                            eType = ESuspectType.Unknown;
                            // Any mode other than MicrAndIqa and Bofd leaves the type as Unknown.
                            // Such rows are still inserted but counted as neither Iqa nor Micr.
                            switch (mode)
                            {
                                case EValidationMode.MicrAndIqa:
                                    eType = ESuspectType.Iqa;

                                    // Set our suspect type by looking at the actions
                                    if (results.Length >= 24)
                                    {
                                        // In MicrAndIqa mode, a row is Micr when any of columns 15
                                        // to 23 holds text after quotes are blanked, and Iqa
                                        // otherwise. Rows with fewer than 24 columns are always
                                        // Iqa. Example: a row whose column 17 is "X" becomes Micr.
                                        for (int i = 15; i < 24; i++)
                                        {
                                            if (!string.IsNullOrWhiteSpace(results[i].Replace('"', ' ')))
                                            {
                                                eType = ESuspectType.Micr;
                                                break;
                                            }
                                        }
                                    }

                                    break;
                                    
                                case EValidationMode.Bofd:
                                    eType = ESuspectType.Bofd;
                                    break;  // bofd
                            }


                            fields = string.Format("{0}, {1}, {2}, {3}", 1, 2, 3, 0);

                            // rcResult is overwritten for each row, so after a run without
                            // exceptions the method returns the result of the last accepted row.
                            rcResult = FindAndInsertSuspect(nFileRef, nPickListRef, fields, eType, ESuspectStatus.WaitingForReview);

                            // incremenet counters for log to user
                            if (rcResult == ResultCode.Success)
                            {
                                if (eType == ESuspectType.Iqa)
                                    nIqa++;

                                if (eType == ESuspectType.Micr)
                                    nMicr++;
                            }
                        }
                    }

                    m_Log.Benchmark = bench1.Duration;
                    // nLines counts every accepted row, whether or not its insert succeeded, so it
                    // can exceed nIqa plus nMicr.
                    if (nLines == 0)
                    {
                        m_Log.LogInformationMessage(string.Format("No {0} suspects.", mode));
                    }
                    else
                    {
                        m_Log.LogInformationMessage(string.Format("Successfully imported {0} {1} supsects. ({2} Iqa and {3} Micr.) {4}", nLines, mode, nIqa, nMicr, bench1.Duration));
                    }
                }

            }
            catch (Exception ex)
            {
                rcResult = ResultCode.UnknownError;
                m_Log.LogErrorMessage(ex, string.Format("Error reading suspect file. {0}", filename));
            }

            return rcResult;
        }

        // ----
        #region Misc functions and classes
        // ----

        internal class AdjustData
        {
            public double? Amount { get; set; }
            public string RoutingNum { get; set; }
            public string Account { get; set; }
            public string CheckNum { get; set; }

            public string ImageSteps { get; set; }
            public string BOFDSequenceNum { get; set; }
            public DateTime BOFDDate { get; set; }
        }

        internal class CorrectData
        {
            public string RoutingNum { get; set; }
            public string Account { get; set; }
            public string CheckNum { get; set; }

            public string ImageSteps { get; set; }
            public string BOFDSequenceNum { get; set; }
            public DateTime BOFDDate { get; set; }
        }

        /// <summary>
        /// Places the cash letter at 10^14, the bundle at 10^9 and the item in the low digits; for
        /// example, 3, 12 and 45 give 300012000000045. The parts stay apart only while nItem is
        /// below 10^9 and nBundle below 10^5.
        /// </summary>
        internal static long GetPickListRef(int nCL, int nBundle, int nItem)
        {
            return (long)((nCL * Math.Pow(10, 14)) + (nBundle * Math.Pow(10, 9)) + nItem);
        }

        /// <summary>
        /// Insert the suspect item into the ItemSuspect table so that it can be reviewed.
        /// </summary>
        internal ResultCode InsertSuspect(ESuspectType eType, long nBundleID, long? nItemID, long? nReturnItemID, long? nCLID, long? nFileID, int? nChannelID, string strFields, int nUserID)
        {
            ResultCode rc = ResultCode.Success;

            // The insert procedure reports back through nUpdated; a null or non-positive value is
            // logged and returned as ItemNotFound.
            int? nUpdated = null;
            using (X9RetryDataContext dc = new X9RetryDataContext(DBConnectionString))
            {
                // The status argument is always WaitingForReview, whatever the caller wants, and
                // both enums are passed as short.
                dc._ItemSuspect_INSERT(nItemID, nReturnItemID, nBundleID, nCLID, nFileID, nChannelID, (short)(int)eType, (short)ESuspectStatus.WaitingForReview, nUserID, strFields, ref nUpdated);
            }


            if ((nUpdated.HasValue && nUpdated > 0) == false)
            {
                m_Log.LogErrorMessage(String.Format("UpdateIsDuplicate for item {0} not stored in ItemSuspectTable", nItemID));

                rc = ResultCode.ItemNotFound;
            }

            return rc;
        }

        /// <summary>
        /// Find Item based on a pick list reference number
        /// </summary>
        internal bool FindItem(long nFileRef, long nItemRef, ref long? nBundleID, ref long? nItemID, ref long? nReturnItemID, ref long? nCLID, ref int? nChannelID, ref long? nFileID)
        {
            int? nFoundItemType = null;
            using (X9RetryDataContext dc = new X9RetryDataContext(DBConnectionString))
            {
                dc._FindItemByPickListRef(nFileRef, nItemRef, ref nItemID, ref nReturnItemID, ref nBundleID, ref nCLID, ref nChannelID, ref nFileID, ref nFoundItemType);
            }
            // A lifted comparison treats null as not greater than zero, so IDs the procedure left
            // null count as not found.
            return (nReturnItemID > 0) || (nItemID > 0);
        }

        /// <summary>
        /// Update the ItemSuspect Status table.
        /// </summary>
        public ResultCode UpdateSuspectStatus(long? nItemID, long? nReturnItemID, ESuspectType stype, ESuspectStatus status, bool bRequireReservation)
        {
            // ItemID takes precedence when both IDs are set. With neither set, nothing is updated
            // and MissingItemID is returned.
            if (nItemID != null)
                return UpdateSuspectStatus(EByID.ItemID, nItemID.Value, stype, status, bRequireReservation);

            if (nReturnItemID != null)
                return UpdateSuspectStatus(EByID.ReturnItemID, nReturnItemID.Value, stype, status, bRequireReservation);

            return ResultCode.MissingItemID;
        }

        /// <summary>
        /// Update the ItemSuspect Status table.
        /// </summary>
        /// <param name="eBy">Which kind of ID nID holds.</param>
        /// <param name="nID">The ID of the item, return item, bundle, cash letter or file.</param>
        public ResultCode UpdateSuspectStatus(EByID eBy, long nID, ESuspectType stype, ESuspectStatus status, bool bRequireReservation)
        {
            ResultCode rc = ResultCode.Success;
            long? nItemID = null, nReturnItemID = null, nBundleID = null, nCLID = null, nFileID = null;
            // Exactly one of the five IDs is set from nID and the rest stay null, so only the
            // matching ID argument reaches the procedure non-null.
            switch (eBy)
            {
                case EByID.ItemID:
                    nItemID = nID;
                    break;
                case EByID.ReturnItemID:
                    nReturnItemID = nID;
                    break;
                case EByID.BundleID:
                    nBundleID = nID;
                    break;
                case EByID.CLID:
                    nCLID = nID;
                    break;
                case EByID.FileID:
                    nFileID = nID;
                    break;
            }

            // rc is not changed before this test, so the update always runs and the method reports
            // Success.
            if (rc == MelsaRia.X9SQL.ResultCode.Success)
            {
                using (X9RetryDataContext dc = new X9RetryDataContext(DBConnectionString))
                {
                    dc._ItemSuspect_UPDATE(nItemID, nReturnItemID, nBundleID, nCLID, nFileID, (short)(int)stype, (short)(int)status, UserID);
                }
            }

            return rc;
        }
        #endregion
    }
}
