/*
 * Converts check image files in the X9.37 layout between disk, a SQL Server schema and an
 * in-memory record list. On import, LoadFileToDB calls ParseX937File, which splits the
 * length-prefixed file into record objects in m_arRecList. It then calls SaveX937File, which
 * enriches those records in memory and saves them in file order, carrying parent ids in a
 * ForeignKeyContext and handing image groups to a background pool. On export,
 * GenerateX937FileFromDB calls RetrieveX937FileFromDB to rebuild the list from the database, then
 * adjusts and rebalances it before writing. Most paths report through LastOperationResult and
 * ErrorMessage rather than by throwing.
 */
using ElroRia.Data;
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Import;
using MelsaRia.X9SQL.Linq;
using MelsaRia.X9SQL.Maintain;
using MelsaRia.X9SQL.Utils;
using AmpLibNetClasses;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Linq;
using System.Xml.Linq;
using LoadOptions = MelsaRia.X9SQL.Import.LoadOptions;
using LoadStatistics = MelsaRia.X9SQL.Import.LoadStatistics;

namespace MelsaRia.X9SQL.ICL
{
    /// <summary>
    /// Holds one file's record list plus the outcome of the last load, save or export. Import and
    /// export both replace m_arRecList, so a single instance carries one file at a time. Counters
    /// such as m_nFileLoadOperationCount are kept across calls on the same instance.
    /// </summary>
    public class X9File : IDisposable
    {
        internal static readonly object m_lock = new object();
        /// <summary>
        /// Set to true by SaveX937File when it meets a 25 record, and copied into the load
        /// statistics. Only SaveX937File's loop changes it.
        /// </summary>
        private bool m_bContainsForwardItems;
        /// <summary>
        /// Set to true by SaveX937File when it meets a 31 record. Like the forward flag, it is
        /// never cleared back to false on this instance.
        /// </summary>
        private bool m_bContainsReturnItems;
        /// <summary>
        /// Reset to 0 at the start of SaveX937File. It counts 25, 31 and 61 records as the loop
        /// reaches them, before each one is saved. The progress logging tests its value with a
        /// modulus.
        /// </summary>
        private int m_nItemCount;
        /// <summary>
        /// Incremented once per LoadFileToDB call, including calls that fail, and reported as
        /// NumberOfOperationsDuringInstance in the statistics.
        /// </summary>
        private int m_nFileLoadOperationCount;
        /// <summary>
        /// Parsing sets it from the first bytes of the file. Retrieval sets it from the 01 record's
        /// Endian text, where any value other than "Motorola" means Intel.
        /// </summary>
        private ByteOrderType m_eByteOrder;
        /// <summary>
        /// Counts only the records SaveX937File saves on its own thread. Image groups saved by the
        /// background pool are not added here, so RecordsSaved in the statistics excludes them.
        /// </summary>
        private int m_nRecordsInserted;
        /// <summary>
        /// Stays -1 until an 01 record is saved in SaveX937File or a file id is passed to
        /// RetrieveX937FileFromDB. SaveX937File resets it to -1 before saving, so a failed save
        /// leaves it -1 unless the 01 got through.
        /// </summary>
        private long m_nFileID = -1;
        private string m_strErrorMessage = "";
        private ResultCode m_eLastOpResultCode;
        /// <summary>
        /// Parsing reads from this path as given, so it must name an existing file. Retrieval
        /// overwrites it with the FileName stored on the 01 record.
        /// </summary>
        private string m_strFile = "";
        /// <summary>
        /// Retrieval fills it from the 01 record's FileURL and combines it with m_strFile to reopen
        /// the stored file for variable-length data. RecordFactory also receives it during parsing.
        /// </summary>
        private string m_strFileRestingPath = "";
        /// <summary>
        /// Records in the same order as in the file. TagImages, Add28sToRecords and other passes
        /// keep indexes into it, so inserting or removing records while one of them runs shifts the
        /// indexes those passes hold.
        /// </summary>
        private List<BaseRecord> m_arRecList = new List<BaseRecord>();
        /// <summary>
        /// Handed by reference to every background image batch during SaveX937File. LoadFileToDB
        /// reads its count for the duplicate warning and the statistics.
        /// </summary>
        private List<string> m_arDuplicateImages = new List<string>();
        private FileEncodingType m_eFileEncType;
        private LoadStatistics m_oLoadStats;
        /// <summary>
        /// The decoder chosen by ParseX937File: EBCDIC or ASCII. SaveX937File passes it to
        /// ReparseFromFile when ConserveMemory is on, so a save needs a parse on the same instance
        /// first.
        /// </summary>
        private System.Text.Encoding enc;
        /// <summary>
        /// Created lazily by the first AddToDupXmlStream call. While it is null,
        /// InsertControlToXmlStream does nothing.
        /// </summary>
        private XmlDocument m_oDuplicateXml;
        private const int BUFFER_SIZE = 1048576;
        /// <summary>
        /// Reset to 0 by ParseX937File and raised during SaveX937File. Together with
        /// NumReturnDuplicates it gives DuplicateItemCount in the statistics. Both counters are
        /// also handed to every queued image batch.
        /// </summary>
        private RefInteger NumDuplicates = new RefInteger();
        private RefInteger NumReturnDuplicates = new RefInteger();


        #region Public Properties

        public bool WriteToEventLog { get; set; } = true;

        public ResultCode LastOperationResult { get { return m_eLastOpResultCode; } set { m_eLastOpResultCode = value; } }
        public FileEncodingType FileEncoding { get { return m_eFileEncType; } set { m_eFileEncType = value; } }
        public bool ContainsForwardItems { get { return m_bContainsForwardItems; } }
        public bool ContainsReturnItems { get { return m_bContainsReturnItems; } }
        public int ItemCount { get { return m_nItemCount; } }
        public ByteOrderType ByteOrder { get { return m_eByteOrder; } set { m_eByteOrder = value; } }
        public long FileID { get { return m_nFileID; } set { m_nFileID = value; } }
        public string ErrorMessage { get { return m_strErrorMessage; } set { m_strErrorMessage = value; } }
        public string VendorIdentifier { get; set; }
        public int ChannelID { get; set; }
        public long FileRef { get; set; }
        public string FileName { get { return m_strFile; } set { m_strFile = value; } }

        /// <summary>
        /// backwards compatibility
        /// </summary>
        public string DBConnectionString
        {
            get
            {
                // Reads and writes go through Conn, so Conn must not be null. The parameterless
                // constructor creates one, but the other constructor stores whatever it is given.
                return Conn.ConnectionString;
            }
            set
            {
                Conn.ConnectionString = value;
            }
        }
        public ConnectionInfo Conn { get; set; }
        public XmlDocument DuplicateXml { get { return m_oDuplicateXml; } }
        /// <summary>
        /// After a successful LoadFileToDB every entry in this list has been set to null while the
        /// count stays the same, so readers must expect null elements.
        /// </summary>
        public List<BaseRecord> Records { get { return m_arRecList; } internal set { m_arRecList = value; } }
        public LoadStatistics LoadStatistics { get { return m_oLoadStats; } }
		public string FinalFileRestingDirectory { get { return m_strFileRestingPath; } set { m_strFileRestingPath = value; } }
        #endregion

        #region .  Ctors  .

        /// <summary>
        /// Starts with a fresh ConnectionInfo, so DBConnectionString can be set before any load.
        /// </summary>
        public X9File()
        {
            Conn = new ConnectionInfo();
        }
        /// <summary>
        /// Keeps the caller's ConnectionInfo instance itself, so later changes to it, such as a
        /// SqlTrans that SaveX937File may roll back, are seen here too.
        /// </summary>
        public X9File(ConnectionInfo conn)
        {
            Conn = conn;
        }

        #endregion

        #region  LOAD: File needs to be loaded via either LoadX937File() or LoadX937FileWithoutDB()  

        /// <summary>
        /// Rebuilds the whole file, or the part picked by the specific ids, as records in file
        /// order. It reads the 01 header, file-level 68s, then each cash letter with its 68s and
        /// bundles. Each bundle brings its 68s, forward items through ItemHelper, return items with
        /// their addenda and images, and its 70. Each cash letter ends with its 90, and the 99
        /// comes last. Every query runs through GetSqlDataReader, and any exception becomes
        /// DBRetrieveError with the message kept in m_strErrorMessage.
        /// </summary>
        internal ResultCode RetrieveX937FileFromDB(Export.ExportOptions o, long nFileID, long? nSpecificCLID, long? nSpecificBundleID, ItemIdentifier specificItem, bool bRetrieveVariableLengthData, bool bRemoveDuplicates)
        {
            ResultCode eResult = ResultCode.Success;
            try
            {
                m_nFileID = nFileID;
                // A file id of -1 means none was given. The method returns MissingFileID without
                // touching the database or the current record list.
                if (m_nFileID == -1)
                {
                    eResult = ResultCode.MissingFileID;
                    m_strErrorMessage = "No file id was provided when trying to retrieve a file from the database.";
                    m_eLastOpResultCode = eResult;
                    return eResult;
                }

                // The list is built locally and only swapped into m_arRecList once everything has
                // been read. If an exception is thrown, the previous list stays in place.
                List<BaseRecord> arRecList = new List<BaseRecord>();
                long nOldCLID = -1;
                long nOldBunID = -1;
                long nOldReturnItemID = -1;
                int nRecIndex = 0;
                int ncurrentCashLetterRelativeIndex = 0;
                int ncurrentBundleRelativeIndex = 0;
                int ncurrentReturnItemRelativeIndex = 0;
                System.Text.StringBuilder sbRecs = new System.Text.StringBuilder();
                bool bGotRecords = false;
                // One retrying reader wrapper serves every query below, set to NumberOfRetries 10
                // and WaitBetweenRetriesMs 100. Each loop advances its reader through cmd.Read
                // instead of calling the reader directly.
                RetryDBCommand cmd = new RetryDBCommand();
                cmd.Log = new DBLogger();
                cmd.NumberOfRetries = 10;
                cmd.WaitBetweenRetriesMs = 100;
                SqlDataReader oReader = GetSqlDataReader("_X937_01_File_Retrieve_ByFK", "@FileID", nFileID, null, null);
                FileStream fsX937 = null;
                // Only the first header row is used. If the procedure returns no rows, or no
                // reader at all, bGotRecords stays false and the method throws below.
                if (oReader != null && cmd.Read(oReader))
                {
                    bGotRecords = true;

                    // The constructor arguments are placeholders. Encoding and byte order are
                    // reassigned from the populated values a few lines down. fsX937 is still null
                    // here, so the header is filled without file access.
                    X937Record01 oRec = new X937Record01("", "", FileEncodingType.ASCII, ByteOrderType.Motorola, "");
                    oRec.PopulateFromDB(oReader, 1, fsX937, Conn.ConnectionString);
                    FileEncodingType fileEncoding;
                    // Any encoding text other than "EBCDIC" is treated as ASCII. The result is
                    // stored on the instance and on the 01 record, and later passed to 34 and 52
                    // records.
                    if (oRec.Encoding == "EBCDIC")
                        fileEncoding = FileEncodingType.EBCDIC;
                    else
                        fileEncoding = FileEncodingType.ASCII;

                    if (oRec.Endian == "Motorola")
                        m_eByteOrder = ByteOrderType.Motorola;
                    else
                        m_eByteOrder = ByteOrderType.Intel;

                    m_strFile = oRec.FileName;
                    m_strFileRestingPath = oRec.FileURL;
                    m_eFileEncType = fileEncoding;
                    oRec.FileEncoding = fileEncoding;
                    oRec.ByteOrderType = m_eByteOrder;
                    VendorIdentifier = oRec.VendorIdentifier;
                    // The stored file is found again by joining the resting directory with the
                    // stored file name. The stream opened from this path supplies variable-length
                    // data to every PopulateFromDB call below.
                    string sFull = Path.Combine(m_strFileRestingPath, m_strFile);
                    // File may not be there if user deleted the file without going through the DTM to delete
                    // a file.  This will only load the fileheader/filecontrol records then
                    if (bRetrieveVariableLengthData)
                    {
                        // When the file is gone from disk, variable-length retrieval is switched
                        // off instead of failing. fsX937 stays null, and the records come back
                        // without data from the file.
                        if (!File.Exists(sFull))
                            bRetrieveVariableLengthData = false;
                        else
                            fsX937 = new FileStream(sFull, FileMode.Open);
                    }

                    arRecList.Add(oRec);

                    oReader.Close();
                }
                // The thrown exception is caught at the bottom of this method and turned into
                // DBRetrieveError, so the caller sees a result code and never the exception.
                if (!bGotRecords)
                    throw new System.Exception("File n (" + nFileID.ToString() + ")does not exist in DB.");

                // File-level 68 records are read only when the export options keep 68s and
                // X9Settings says files can carry them. The same double test guards the cash
                // letter, bundle and return item 68 lookups.
                if (!o.RemoveRecord68s && X9Settings.File68sPossible)
                {
                    SqlDataReader oReader68s = X937Record68.GetSqlDataReader("@FileID", nFileID, Conn.ConnectionString);
                    if (oReader68s != null)
                    {
                        while (cmd.Read(oReader68s))
                        {
                            X937Record68 oRec = new X937Record68();
                            oRec.PopulateFromDB(oReader68s, 1, fsX937, Conn.ConnectionString);
                            arRecList.Add(oRec);
                        }
                        oReader68s.Close();
                    }
                }
                //
                // retrieve all other child records within the file
                //
                SqlDataReader oReader10 = GetSqlDataReader("_X937_10_CashLetter_Retrieve_ByFK", "@FileID", nFileID, "@CLID", nSpecificCLID);
                // Cash letters are read by file id. nSpecificCLID is added as @CLID only when it
                // is not null, so null returns all of the file's cash letters.
                if (oReader10 != null)
                {
                    while (cmd.Read(oReader10))
                    {
                        nRecIndex++;
                        ncurrentBundleRelativeIndex = 0;
                        // Column 0 of the cash letter row is taken as the id that keys the 68,
                        // bundle and control lookups for this cash letter.
                        nOldCLID = oReader10.GetInt64(0);
                        X937Record10 oRec10 = new X937Record10();
                        oRec10.PopulateFromDB(oReader10, 1, fsX937, Conn.ConnectionString);
                        arRecList.Add(oRec10);
                        // retrieve all 68 records that are owned by the cashletter
                        if (!o.RemoveRecord68s && X9Settings.CashLetter68sPossible)
                        {
                            SqlDataReader oReader68s = X937Record68.GetSqlDataReader("@CLID", nOldCLID, Conn.ConnectionString);
                            if (oReader68s != null)
                            {
                                while (cmd.Read(oReader68s))
                                {
                                    X937Record68 oRec = new X937Record68();
                                    oRec.PopulateFromDB(oReader68s, 1, fsX937, Conn.ConnectionString);
                                    arRecList.Add(oRec);
                                }
                                oReader68s.Close();
                            }
                        }
                        // Bundles are read for the current cash letter. nSpecificBundleID narrows
                        // the query to one bundle only when it is not null.
                        SqlDataReader oReader20 = GetSqlDataReader("_X937_20_Bundle_Retrieve_ByFK", "@CLID", nOldCLID, "@BundleID", nSpecificBundleID);
                        if (oReader20 != null)
                        {
                            while (cmd.Read(oReader20))
                            {
                                nRecIndex++;
                                ncurrentCashLetterRelativeIndex = 0;
                                // Column 0 of the bundle row is the bundle id used by every child
                                // query down to the 70 record.
                                nOldBunID = oReader20.GetInt64(0);
                                X937Record20 oRec20 = new X937Record20();
                                oRec20.PopulateFromDB(oReader20, 1, fsX937, Conn.ConnectionString);
                                arRecList.Add(oRec20);
                                // retrieve all 68 records that are owned by the bundle
                                if (!o.RemoveRecord68s && X9Settings.Bundle68sPossible)
                                {
                                    SqlDataReader oReader68s = X937Record68.GetSqlDataReader("@BundleID", nOldBunID, Conn.ConnectionString);
                                    if (oReader68s != null)
                                    {
                                        while (cmd.Read(oReader68s))
                                        {
                                            X937Record68 oRec = new X937Record68();
                                            oRec.PopulateFromDB(oReader68s, 1, fsX937, Conn.ConnectionString);
                                            arRecList.Add(oRec);
                                        }
                                        oReader68s.Close();
                                    }
                                }

                                // retrieve all 25 and 26 type records (places both in memory in proper order)
                                long nItemID = -1;
                                // Without a specific item the forward item id stays -1. ItemHelper
                                // then receives -1 and appends every forward item of the bundle,
                                // with its addenda, straight into arRecList.
                                if (specificItem != null)
                                    nItemID = specificItem.ForwardItemIDAsNeg1;
                                ItemHelper.GetItemRecords(nItemID, nOldBunID, arRecList, fsX937, bRemoveDuplicates, bRetrieveVariableLengthData, true, o.RemoveRecord68s, Conn.ConnectionString);

                                // A null return item id means GetSqlDataReader sends only
                                // @BundleID, so all of the bundle's return items are read. A
                                // specific item narrows this to one.
                                long? nReturnItemID = null;
                                if (specificItem != null)
                                    nReturnItemID = specificItem.ReturnItemID;

                                Benchmark oBM = new Benchmark();
                                SqlDataReader oReader31 = GetSqlDataReader("_X937_31_ReturnItem_Retrieve_ByFK", "@BundleID", nOldBunID, "@ReturnItemID", nReturnItemID);
                                DBLogger l = new DBLogger("Trace");
                                l.Benchmark = oBM.Duration;
                                l.Message = "ReturnItemRetrieve_ByFK";
                                l.LogType = ELogType.Techy;
                                if (oReader31 != null)
                                {
                                    // Each return item is followed, in this order, by its 32, 33,
                                    // 34 and 35 addenda, its 68s and then its images. This
                                    // rebuilds the order the records have inside a bundle.
                                    while (cmd.Read(oReader31))
                                    {
                                        nRecIndex++;
                                        ncurrentReturnItemRelativeIndex++;
                                        nOldReturnItemID = oReader31.GetInt64(0);
                                        X937Record31 oRec31 = new X937Record31();
                                        oRec31.PopulateFromDB(oReader31, 1, fsX937, Conn.ConnectionString);
                                        arRecList.Add(oRec31);

                                        SqlDataReader oReader32 = GetSqlDataReader("_X937_32_ReturnAddendumA_Retrieve_ByFK", "@ReturnItemID", nOldReturnItemID, null, null);
                                        if (oReader32 != null)
                                        {
                                            while (cmd.Read(oReader32))
                                            {
                                                nRecIndex++;
                                                X937Record32 oRec32 = new X937Record32();
                                                oRec32.PopulateFromDB(oReader32, 1, fsX937, Conn.ConnectionString);
                                                arRecList.Add(oRec32);
                                            }
                                            oReader32.Close();
                                        }
                                        SqlDataReader oReader33 = GetSqlDataReader("_X937_33_ReturnAddendumB_Retrieve_ByFK", "@ReturnItemID", nOldReturnItemID, null, null);
                                        if (oReader33 != null)
                                        {
                                            while (cmd.Read(oReader33))
                                            {
                                                nRecIndex++;
                                                X937Record33 oRec33 = new X937Record33();
                                                oRec33.PopulateFromDB(oReader33, 1, fsX937, Conn.ConnectionString);
                                                arRecList.Add(oRec33);
                                            }
                                            oReader33.Close();
                                        }
                                        SqlDataReader oReader34 = GetSqlDataReader("_X937_34_ReturnAddendumC_Retrieve_ByFK", "@ReturnItemID", nOldReturnItemID, null, null);
                                        if (oReader34 != null)
                                        {
                                            while (cmd.Read(oReader34))
                                            {
                                                nRecIndex++;
                                                X937Record34 oRec34 = new X937Record34();
                                                // The 34 record, unlike the other addenda, gets the
                                                // file encoding before it is populated, so the
                                                // encoding is known while PopulateFromDB runs.
                                                oRec34.FileEncodingType = m_eFileEncType;
                                                oRec34.PopulateFromDB(oReader34, 1, fsX937, Conn.ConnectionString);
                                                arRecList.Add(oRec34);
                                            }
                                            oReader34.Close();
                                        }
                                        SqlDataReader oReader35 = GetSqlDataReader("_X937_35_ReturnAddendumD_Retrieve_ByFK", "@ReturnItemID", nOldReturnItemID, null, null);
                                        if (oReader35 != null)
                                        {
                                            while (cmd.Read(oReader35))
                                            {
                                                nRecIndex++;
                                                X937Record35 oRec35 = new X937Record35();
                                                oRec35.PopulateFromDB(oReader35, 1, fsX937, Conn.ConnectionString);
                                                arRecList.Add(oRec35);
                                            }
                                            oReader35.Close();
                                        }
                                        if (!o.RemoveRecord68s && X9Settings.ReturnItem68sPossible)
                                        {
                                            SqlDataReader oReader68s = X937Record68.GetSqlDataReader("@ReturnItemID", nOldReturnItemID, Conn.ConnectionString);
                                            if (oReader68s != null)
                                            {
                                                while (cmd.Read(oReader68s))
                                                {
                                                    X937Record68 oRec = new X937Record68();
                                                    oRec.PopulateFromDB(oReader68s, 1, fsX937, Conn.ConnectionString);
                                                    arRecList.Add(oRec);
                                                }
                                                oReader68s.Close();
                                            }
                                        }

                                        // The image file id on the 31 record decides where image
                                        // data is read from. When it converts to -1, the images
                                        // come from the main file stream. Otherwise the file named
                                        // by FileHelper.GetFullFileName is opened just for this
                                        // item and closed afterwards.
                                        int fileID = oRec31.ImageFileID.ToInteger(MelsaRia.Internal.Extensions.StringEx.EIntNull.NegOne);
                                        if (fileID != -1)
                                        {
                                            // OpenForRead returns null when the path does not
                                            // exist, so InsertImageRecords can receive a null
                                            // stream here.
                                            FileStream nextFile = OpenForRead(FileHelper.GetFullFileName(fileID, Conn));
                                            nRecIndex = InsertImageRecords(o, -1, nOldReturnItemID, nRecIndex, sbRecs, arRecList, nextFile, oRec31);
                                            if (nextFile != null)
                                                nextFile.Close();
                                        }
                                        else
                                        {
                                            nRecIndex = InsertImageRecords(o, -1, nOldReturnItemID, nRecIndex, sbRecs, arRecList, fsX937, oRec31);
                                        }
                                    }
                                    oReader31.Close();
                                }
                                // Only the first row from the bundle control query is used, so a
                                // bundle contributes at most one 70 record.
                                SqlDataReader oReader70 = GetSqlDataReader("_X937_70_BundleControl_Retrieve_ByFK", "@BundleID", nOldBunID, null, null);
                                if (oReader70 != null)
                                {
                                    if (cmd.Read(oReader70))
                                    {
                                        nRecIndex++;
                                        X937Record70 oRec70 = new X937Record70();
                                        oRec70.PopulateFromDB(oReader70, 1, fsX937, Conn.ConnectionString);
                                        arRecList.Add(oRec70);
                                    }
                                    oReader70.Close();
                                }
                            }
                            oReader20.Close();
                        }
                        // The cash letter control record closes the cash letter after all its
                        // bundles, giving at most one 90 record per cash letter.
                        SqlDataReader oReader90 = GetSqlDataReader("_X937_90_CashLetterControl_Retrieve_ByFK", "@CLID", nOldCLID, null, null);
                        if (oReader90 != null)
                        {
                            if (cmd.Read(oReader90))
                            {
                                nRecIndex++;
                                X937Record90 oRec90 = new X937Record90();
                                oRec90.PopulateFromDB(oReader90, 1, fsX937, Conn.ConnectionString);
                                arRecList.Add(oRec90);
                            }
                            oReader90.Close();
                        }
                    }
                    oReader10.Close();

                    nRecIndex++;
                    // The file control record comes last, after every cash letter, so the list
                    // ends the way the file does.
                    SqlDataReader oReader99 = GetSqlDataReader("_X937_99_FileControl_Retrieve_ByFK", "@FileID", nFileID, null, null);
                    if (oReader99 != null)
                    {
                        if (cmd.Read(oReader99))
                        {
                            // don't need to insert a new record type index
                            nRecIndex++;
                            X937Record99 oRec99 = new X937Record99();
                            oRec99.PopulateFromDB(oReader99, 1, fsX937, Conn.ConnectionString);
                            arRecList.Add(oRec99);
                        }
                        oReader99.Close();
                    }
                }
                // The main file stream is closed only when an earlier step opened it. On an
                // exception it is left for the garbage collector.
                if (fsX937 != null)
                {
                    fsX937.Close();
                    fsX937 = null;
                }
                m_arRecList = null;
                m_arRecList = arRecList;
            }
            catch (Exception ex)
            {
                // Every failure, including a missing header, ends here. The list is not replaced,
                // and the message text keeps the original exception's message.
                eResult = ResultCode.DBRetrieveError;
                m_strErrorMessage = "Exception in X9File.RetrieveX937FileFromDB().  Details: " + ex.Message;
            }
 
            m_eLastOpResultCode = eResult;
            return eResult;
        }

        /// <summary>
        /// Runs a full import: it parses the file named by m_strFile and checks vendor naming for
        /// vendor-mode files. It then saves the records, and on success writes load statistics and
        /// recalculates item summaries. Database-busy exceptions map to DatabaseBusy, other
        /// exceptions to DBLoadingError. The final code is stored in LastOperationResult.
        /// </summary>
        internal ResultCode LoadFileToDB(LoadOptions o)
        {
            ResultCode eResult = ResultCode.Success;

            DBLogger oDBLog = new DBLogger(X9Common.DisplayFileName(o.SourceFileName));
            oDBLog.FileRef = o.FileRef;
            oDBLog.AuditType = EAuditType.FileLoad;
            var startTimeForOverallLoad = DateTime.Now;
            var nstartTimeForSave = startTimeForOverallLoad;
            Benchmark bm = new Benchmark();
            Benchmark bmLoad = null;
            Benchmark bmSave = null;
            // Catch any errors that prevent the partial file/bundle from being deleted during an insert so that entire file can be deleted safely and
            // e.g. avoid cash letter number dup index issues
            try
            {
                // Counted before parsing, so failed attempts also raise
                // NumberOfOperationsDuringInstance.
                m_nFileLoadOperationCount++;
                bmLoad = new Benchmark();
                // A failed parse returns at once with ParseX937File's own code, for example
                // DuplicateFileError or UnrecognizedFileFormat. m_strErrorMessage is then replaced
                // with a generic "Error parsing file".
                eResult = ParseX937File(o);
                if (eResult != ResultCode.Success)
                {
                    m_strErrorMessage = "Error parsing file";
                    m_eLastOpResultCode = eResult;
                    return eResult;
                }
                bmLoad.Stop();

                oDBLog.LogMessage(ELogType.Techy, string.Format("Parse completed in {0}. {1} records.", bmLoad.Duration, m_arRecList.Count), "");
                // For Vendor/Customer files to make sure we can store to the Vendor Inbox, and to validate that a FrontFile is present:
                // NOTE: this could all be more liberal, but fine for forseeable future. e.g. Could accept a 31-FullTransaction Pay File
                if (o.VendorMode && string.IsNullOrEmpty(this.VendorIdentifier) && HasForwardItems(m_arRecList))
                {
                    // In vendor mode a file that holds forward items (25 records) must already
                    // have a vendor identifier, normally taken from its name. If it has none, the
                    // load stops before anything is saved.
                    eResult = ResultCode.MissingVendor;
                    // "xx" is the example vendor code shown when no vendor is configured or the
                    // settings cannot be read.
                    string sVendorEx = "xx";
                    try {
                        // The loop only takes the first configured vendor's ID, to use in the
                        // example file name in the message.
                        foreach (Vendor v in X9Settings.Vendors)
                        {
                            sVendorEx = v.ID;
                            break;
                        }
                    }catch(Exception ex2)
                    {
                        oDBLog.LogWarningMessage("Unable to determine first vendor.  Processing will continue. " + ex2.Message);
                    }
                    // Placeholder {0} is the example vendor code and {1} the file name. For
                    // instance, with vendor ABC and file DATA.X9 the example reads
                    // ABC-INPUT-DATA.X9.
                    m_strErrorMessage = string.Format("{1} is not properly named.  File names for BOFD files must start with the Vendor code followed by -INPUT (e.g. {0}-INPUT-{1}). ", sVendorEx, Path.GetFileName(o.SourceFileName));
                    m_eLastOpResultCode = eResult;
                    return eResult;
                }
                nstartTimeForSave = DateTime.Now;
                bmSave = new Benchmark();
                if (eResult == ResultCode.Success)
                {
                    // SaveX937File can also throw after rolling back and deleting the partial
                    // file. That exception is handled by the catch below.
                    eResult = SaveX937File(o, Conn);
                }
                bmSave.Stop();
            }
            catch (Exception ex)
            {
                // DBHelper.DatabaseIsBusy decides whether the failure is reported as DatabaseBusy,
                // logged as technical text, or as DBLoadingError with the exception logged as an
                // error.
                if (DBHelper.DatabaseIsBusy(ex))
                {
                    eResult = ResultCode.DatabaseBusy;
                    m_strErrorMessage = "Database is busy";
                    oDBLog.LogTechyMessage(m_strErrorMessage);
                }
                else {
                    eResult = ResultCode.DBLoadingError;
                    m_strErrorMessage = ex.Message;
                    oDBLog.LogErrorMessage(ex);
                }
            }

            // Statistics, the summary recalculation and the clearing of the record list happen
            // only after a successful save. Failed loads keep their records in memory.
            if (eResult == ResultCode.Success)
            {
                try
                {
                    DateTime nendTime = DateTime.Now;
                    int nPeriodRecordCount = m_arRecList.Count;
                    int nInsertedRecordCount = m_nRecordsInserted;
                    int nRecordsSavedPerSecond = 0;
                    int nItemsSavedPerSecond = 0;
                    TimeSpan spnOverall = (nendTime - startTimeForOverallLoad);
                    TimeSpan spnParse = (nstartTimeForSave - startTimeForOverallLoad);
                    TimeSpan spnSave = (nendTime - nstartTimeForSave);
                    // ConvertSpanToSeconds rounds to the nearest whole second, so saves shorter
                    // than half a second give 0 and leave both per-second rates at 0.
                    int nSaveSeconds = this.ConvertSpanToSeconds(spnSave);
                    // The rates use integer division. For example, 1,000 inserted records in 3
                    // seconds give 333 records per second.
                    if (nSaveSeconds > 0)
                    {
                        if (nInsertedRecordCount > 0)
                            nRecordsSavedPerSecond = System.Convert.ToInt32(nInsertedRecordCount / nSaveSeconds);

                        if (m_nItemCount > 0)
                            nItemsSavedPerSecond = System.Convert.ToInt32(m_nItemCount / nSaveSeconds);
                    }

                    string sStatsMessage = "";
                    // With no error message, the stats message only warns about duplicate images.
                    // Otherwise the error text is stored instead of the warning.
                    if (m_strErrorMessage == string.Empty)
                    {
                        if (m_arDuplicateImages.Count > 0)
                        {
                            StringBuilder sb = new StringBuilder();
                            sb.AppendFormat("WARNING! UpdateIsDuplicate images found in DB!! {0} images already existed in database (Please note that new images were inserted).", m_arDuplicateImages.Count);
                            sStatsMessage = sb.ToString();
                            // The message is cut to its first 2,500 characters.
                            if (sStatsMessage.Length > 2500)
                                sStatsMessage = sStatsMessage.Substring(0, 2500);
                        }
                    }
                    else
                    {
                        sStatsMessage = m_strErrorMessage;
                    }
                    m_oLoadStats = new LoadStatistics(this.Conn.ConnectionString);
                    m_oLoadStats.ContainsForwardItems = ContainsForwardItems;
                    m_oLoadStats.ContainsReturnItems = ContainsReturnItems;
                    // The header and control records are taken from the first and last list
                    // positions only when those positions hold an 01 and a 99. Otherwise the
                    // statistics leave Record01 or Record99 unset.
                    if (m_arRecList.Count > 0)
                    {
                        BaseRecord o1 = m_arRecList[0];
                        if (o1.Type == X937RecordType.X937Record01)
                        {
                            m_oLoadStats.Record01 = o1 as X937Record01;
                        }
                        o1 = m_arRecList[m_arRecList.Count - 1];
                        if (o1.Type == X937RecordType.X937Record99)
                        {
                            m_oLoadStats.Record99 = o1 as X937Record99;
                        }
                    }
                    m_oLoadStats.DuplicateImages = m_arDuplicateImages;
                    m_oLoadStats.FileID = m_nFileID;
                    m_oLoadStats.FileName = Path.GetFileName(m_strFile);
                    m_oLoadStats.Start = startTimeForOverallLoad;
                    m_oLoadStats.End = nendTime;
                    m_oLoadStats.OverallDuration = this.ConvertSpanToSeconds(spnOverall);
                    m_oLoadStats.ParseDuration = this.ConvertSpanToSeconds(spnParse);
                    m_oLoadStats.SaveDuration = this.ConvertSpanToSeconds(spnSave);
                    m_oLoadStats.FileRecordCount = nPeriodRecordCount;
                    m_oLoadStats.RecordsSaved = nInsertedRecordCount;
                    m_oLoadStats.ItemsSaved = m_nItemCount;
                    m_oLoadStats.NumberOfOperationsDuringInstance = m_nFileLoadOperationCount;
                    m_oLoadStats.Result = eResult;
                    m_oLoadStats.DuplicateImageCount = m_arDuplicateImages.Count;
                    m_oLoadStats.ErrorMessage = sStatsMessage;
                    m_oLoadStats.RecordsSavedPerSecond = nRecordsSavedPerSecond;
                    m_oLoadStats.ItemsSavedPerSecond = nItemsSavedPerSecond;
                    // Duplicate forward items and duplicate return items are added together into
                    // one count.
                    m_oLoadStats.DuplicateItemCount = NumDuplicates.Value + NumReturnDuplicates.Value;
                    m_oLoadStats.Save();
                    bm.Stop();
                    // Overall time comes from bm, which started before parsing. Parse and save
                    // times come from their own benchmarks.
                    oDBLog.Benchmark = string.Format("Overall:{0}  Parse:{1}  Save:{2} ", bm.Duration, bmLoad.Duration, bmSave.Duration);
                    oDBLog.FileID = FileID;
                    if (eResult == ResultCode.Success)
                    {
                        oDBLog.LogTechyMessage(string.Format("Successfully loaded file. Items:{0} Duplicates:{1}", m_oLoadStats.ItemsSaved, m_oLoadStats.DuplicateItemCount));
                    }
                    else
                    {
                        oDBLog.LogErrorMessage(sStatsMessage);
                    }
                    // The use of a SqlTransaction in the long for loop above created nasty deadlocks because it locked long periods, now recalc after the commit:
                    X9Calc.RecalcItemSummary(Conn.ConnectionString);
                    // Cleanup (may not be necessary on the stack, but many ImageData records already loaded..shouldn't hurt)
                    for (int i = 0; i < this.m_arRecList.Count; i++)
                    {
                        // Each entry is set to null to release the parsed records, but the list
                        // keeps its length. Records therefore returns a list of nulls after a
                        // successful load.
                        m_arRecList[i] = null;
                    }
                }
                catch (Exception ex)
                {
                    eResult = ResultCode.UnknownError;
                    m_strErrorMessage = ex.Message;
                    oDBLog.LogErrorMessage(ex);
                }
            }

            m_eLastOpResultCode = eResult;
            return eResult;
        }
        /// <summary>
        /// Creates one waiting batch adjustment for the whole file from the adjustment details and
        /// the business unit's cost center, ledger account and category. The item-level fields are
        /// set to null. FileID must already name a stored file. A null business unit throws before
        /// anything is inserted. The new adjustment id comes from DbItemAdjustment.Insert.
        /// </summary>
        public long? AddFileAdjustment(AdjustFileInfo afi, BusinessUnit bu)
        {
            SqlOptions conn = DbCommon.GetOptions(Conn);
            if(bu == null) throw new Exception("Business unit is not set");
            ItemAdjustmentInfo iai = new ItemAdjustmentInfo();
            iai.FileID = FileID;
            iai.AdjStatus = EItemAdjustmentStatus.Waiting;
            iai.IsDebit = afi.IsDebit;
            iai.Amount = afi.Amount;
            iai.Description = afi.Description;
            iai.AdjType = afi.ItemAdjustmentType;
            iai.CostCenter = bu.CostCenter;
            iai.GLAccount = bu.GeneralLedgerAccount;
            iai.ItemCategoryID = bu.ItemCategoryID;
            iai.IsBatch = true;
            iai.ItemIdentifier = null;
            iai.MemberAccount = null;
            iai.ItemAccountID = null;
            iai.AccountType = null;
            iai.AccessNumber = null;
            iai.TargetItemStatus = null;
            iai.TargetCloseStatus = null;
            iai.AccountName = null;
            iai.OverdrawnStatus = EOverdrawnStatus.NotDetermined;
            return DbItemAdjustment.Insert(conn, iai);
        }
        #endregion

        /// <summary>
        /// Appends each 50 image view detail record for one item with its 52 image data and 54
        /// analysis records to arRecords. Each 52's image is rewritten through the imaging library
        /// when possible. It returns nRecIndex raised by one per record read, so the caller's
        /// running index continues after the images.
        /// </summary>
        private int InsertImageRecords(Export.ExportOptions o, long nItemID, long nReturnID, int nRecIndex, System.Text.StringBuilder sbRecs, List<BaseRecord> arRecords, FileStream fsX937, X937Record31 o31)
        {
            int ncurrentImageRelativeIndex = 0;
            long nOldImgDetailID = -1;
            string sSQLproc = "";
            long nSpecificID = 0;
            RetryDBCommand cmd = new RetryDBCommand();
            cmd.Log = new DBLogger();
            cmd.NumberOfRetries = 10;
            cmd.WaitBetweenRetriesMs = 100;
            DBLogger log = new DBLogger();
            ItemIdentifier id = new ItemIdentifier();
            id.ForwardItemID = nItemID;
            id.ReturnItemID = nReturnID;
            // A forward item id other than -1 selects the @ItemID parameter. Otherwise
            // @ReturnItemID is used. Both calls in this class pass -1, so they read return item
            // images.
            if (nItemID != -1)
            {
                sSQLproc = "@ItemID";
                nSpecificID = nItemID;
            }
            else
            {
                sSQLproc = "@ReturnItemID";
                nSpecificID = nReturnID;
            }
            SqlDataReader oReader50 = GetSqlDataReader("_X937_50_ImageViewDetails_Retrieve_ByFK", sSQLproc, nSpecificID, null, null);
            if (oReader50 != null)
            {
                while (cmd.Read(oReader50))
                {
                    nRecIndex++;
                    ncurrentImageRelativeIndex++;
                    // Column 0 of the 50 row is the image detail id that keys its 52 and 54
                    // lookups.
                    nOldImgDetailID = oReader50.GetInt64(0);
                    X937Record50 oRec50 = new X937Record50();
                    oRec50.PopulateFromDB(oReader50, 1, fsX937, Conn.ConnectionString);
                    SqlDataReader oReader52 = GetSqlDataReader("_X937_52_ImageViewData_Retrieve_ByFK", "@ImgDetailID", nOldImgDetailID, null, null);
                    if (oReader52 != null)
                    {
                        while (cmd.Read(oReader52))
                        {
                            nRecIndex++;
                            X937Record52 oRec52 = new X937Record52();
                            // Each 52 is told to load its variable-length image data. It gets the
                            // file encoding and, when a 31 record was supplied, that record's
                            // ReturnRef.
                            oRec52.RetrieveVariableLengthData = true;
                            oRec52.FileEncodingType = m_eFileEncType;
                            oRec52.ReturnRef = o31 != null ? o31.ReturnRef : new long?();
                            // View side "0" marks the front image. Any other value marks the image
                            // as not front.
                            oRec52.IsFrontImage = oRec50.ViewSideIndicator == "0" ? true : false;
                            oRec52.PopulateFromDB(oReader52, 1, fsX937, Conn.ConnectionString);
                            try
                            {
                                // Image bytes are written to a temporary TIFF in the work folder
                                // and loaded by the imaging library. They are saved again with the
                                // option string "B=1" and read back in place of the original
                                // bytes. Both temporary files are then deleted.
                                if (oRec52.ImageData != null)
                                {
                                    // The temporary names come from the image detail id, so
                                    // o.WorkFolder must exist and be writable.
                                    string sImage = System.IO.Path.Combine(o.WorkFolder, oRec52.ImgDetailID.ToString() + ".tif");
                                    string sImage2 = System.IO.Path.Combine(o.WorkFolder, oRec52.ImgDetailID.ToString() + "Corrected.tif"); 
                                    
                                    using (System.IO.FileStream fs = System.IO.File.Create(sImage))
                                    {
                                        fs.Write(oRec52.ImageData, 0, oRec52.ImageData.Length);
                                    }
                                    AmpLibNet a = new AmpLibNet();

                                    a.LoadImage(sImage);
                                    a.SaveImageEx(sImage2, "B=1","TIF",1);
                                    oRec52.ImageData = System.IO.File.ReadAllBytes(sImage2);

                                    System.IO.File.Delete(sImage);
                                    System.IO.File.Delete(sImage2);

                                    // After the image is rewritten, the data length on the 52 and
                                    // the view data size on the 50 are both set to the new byte
                                    // count, so the two records agree.
                                    oRec52.ImageDataLength = oRec52.ImageData.Length.ToString();
                                    oRec50.ImageViewDataSize = oRec52.ImageData.Length.ToString();
                                }
                            }
                            catch(Exception ex)
                            {
                                // Any failure while rewriting is logged against the item, and the
                                // image bytes already loaded from the database are kept unchanged.
                                log.LogErrorMessage(ex, id, EAuditType.GeneralItem, null, "Unable to insure that image is conforming. Current image will be used.");
                            }

                            // The 50 is added to the list again with each 52 row that belongs to
                            // it, so the detail record always comes just before its data record.
                            arRecords.Add(oRec50);
                            arRecords.Add(oRec52);
                        }
                        oReader52.Close();
                    }
                    else
                    {
                        // When no 52 reader is returned, the 50 is added on its own, with no image
                        // data record after it.
                        arRecords.Add(oRec50);
                    }
                    // Analysis records follow the image records of the same 50, keeping the 50,
                    // 52, 54 order.
                    SqlDataReader oReader54 = GetSqlDataReader("_X937_54_ImageViewAnalysis_Retrieve_ByFK", "@ImgDetailID", nOldImgDetailID, null, null);
                    if (oReader54 != null)
                    {
                        while (cmd.Read(oReader54))
                        {
                            nRecIndex++;
                            X937Record54 oRec54 = new X937Record54();
                            oRec54.PopulateFromDB(oReader54, 1, fsX937, Conn.ConnectionString);
                            arRecords.Add(oRec54);
                        }
                        oReader54.Close();
                    }
                }
                oReader50.Close();
            }
            return nRecIndex;
        }
        /// <summary>
        /// Runs a stored procedure with one required bigint parameter and an optional second one.
        /// It returns the open reader from DBHelper.GetReader. The caller must close the reader,
        /// and must check for null, as every caller here does.
        /// </summary>
        private SqlDataReader GetSqlDataReader(string strProcName, string strParamName, long nID, string strParamName2, long? nID2)
        {
            List<SqlParameter> al = new List<SqlParameter>(1);
            al.Add(new SqlParameter(strParamName, nID));
            // The second parameter is sent only when its value is not null. This is how the
            // retrieval methods choose between "all children" and "one specific child".
            if (nID2 != null)
                al.Add(new SqlParameter(strParamName2, nID2));

            SqlDataReader oRdr = DBHelper.GetReader(this.Conn, strProcName, CommandType.StoredProcedure, al);
            al.Clear();
            return oRdr;
        }
        /// <summary>
        /// Convert.ToInt32 on a double rounds to the nearest integer, with halves going to the even
        /// number. For example, 2.5 seconds becomes 2, 3.5 becomes 4 and 0.4 becomes 0.
        /// </summary>
        private int ConvertSpanToSeconds(TimeSpan oSpn)
        {
            return System.Convert.ToInt32(oSpn.TotalSeconds);
        }
        
        /// <summary>
        /// Reads the file at m_strFile into a new m_arRecList. It detects byte order and encoding
        /// from the first five bytes. Unless duplicate files are allowed, it also hashes the start
        /// of the file and counts matching stored files. Each record is a 4-byte length followed by
        /// that many bytes. Records get relative positions and links to their cash letter and
        /// return item. Failures inside the reading block give ParsingError, and failures around it
        /// give FileIOError.
        /// </summary>
        private ResultCode ParseX937File(LoadOptions o)
        {
            ResultCode eResult = ResultCode.Success;
            // The list is cleared before anything is checked, so a missing file returns
            // FileDoesNotExist and leaves m_arRecList null.
            m_arRecList = null;

            FileStream fsX937 = null;
            DBLogger l;
            int nCount = 0;
            try
            {
                l = new DBLogger(string.Format("Parse {0}", m_strFile));
                bool allowDuplicateFiles = o.AllowDuplicateFiles;
                // Both duplicate counters start from 0 for every parse, so SaveX937File counts
                // only this file's duplicates.
                NumDuplicates.Value = 0;
                NumReturnDuplicates.Value = 0;

                string sRetVal = m_strFile;
                if (!File.Exists(sRetVal))
                {
                    eResult = ResultCode.FileDoesNotExist;
                    m_strErrorMessage = "File (" + sRetVal + ") does not exist.";
                    return eResult;
                }
                long lPosInFile = 0;

                string strHash = "";
                try
                {

                    int nBufSize = 1024;
                    // Five bytes are peeked and the stream is reopened. The first four hold the
                    // first record's length prefix and the fifth is that record's first data byte.
                    // The two checks below rely on these bytes.
                    byte[] chk = new byte[5];
                    fsX937 = new FileStream(sRetVal, FileMode.Open, FileAccess.Read, FileShare.Read);
                    fsX937.Read(chk, 0, 5);
                    fsX937.Close();
                    fsX937 = new FileStream(sRetVal, FileMode.Open, FileAccess.Read, FileShare.Read);
                    // The list capacity is guessed at one record per 1,536 bytes, for example
                    // 10,000 for a 15,360,000-byte file. It is only a starting size, and the list
                    // grows past it when needed.
                    nBufSize = (int)(fsX937.Length / 1536); // 1:1 record 
                    m_arRecList = new List<BaseRecord>(nBufSize);
                    bool bCheckForDuplicates = false;

                    if (!allowDuplicateFiles)
                    {
                        
                        try
                        {

                            int s;
                            // Only the first MaxHashLength bytes are hashed, or the whole file
                            // when it is shorter. For example, with a limit of 1,000,000 a
                            // 3,000,000-byte file is hashed over its first 1,000,000 bytes.
                            if (fsX937.Length >= X9Settings.MaxHashLength)
                                s = X9Settings.MaxHashLength;
                            else
                                s = System.Convert.ToInt32(fsX937.Length);

                            byte[] hash = new byte[s];
                            fsX937.Read(hash, 0, s);
                            if (hash != null)
                            {
                                strHash = MelsaRia.Internal.Hash.GetHash(hash, X9Settings.HashType);

                                // A stored file with the same hash and the same length marks this
                                // file as a duplicate. Parsing still reads the first record so
                                // that the duplicate report can name the file.
                                if (GetNumberOfFileInstances(strHash, fsX937.Length) > 0)
                                {
                                    bCheckForDuplicates = true;
                                }
                            }
                            else
                            {
                                l.LogWarningMessage("The file hash used from duplicate file detection is empty.");
                            }
                        }
                        catch(Exception ex)
                        {
                            // When hashing or the count query fails, the failure is logged as a
                            // warning and the import goes on without duplicate detection.
                            l.LogWarningMessage(string.Format("Unable to do duplicate file detection. {0}.  Consider reducing MaxHashLength={1} setting. The file will continue to be imported.", ex.Message, X9Settings.MaxHashLength));
                        }
                    }
                    // The hash read moved the stream forward, so it is rewound before record
                    // reading starts at offset 0.
                    fsX937.Position = 0;
                    BinaryReader br;

                    // If the fourth peeked byte matches 'P', the length prefix is read as
                    // big-endian through BigEndianReader (Motorola). If the first byte matches
                    // instead, it is read little-endian (Intel). Any other pattern stops with
                    // UnrecognizedFileFormat.
                    if (chk[3] == 'P')
                    {
                        br = new BigEndianReader(fsX937);
                        m_eByteOrder = ByteOrderType.Motorola;
                    }
                    else if (chk[0] == 'P')
                    {
                        br = new BinaryReader(fsX937);
                        m_eByteOrder = ByteOrderType.Intel;
                    }
                    else
                    {
                        fsX937.Close();

                        eResult = ResultCode.UnrecognizedFileFormat;
                        m_strErrorMessage = "Unrecognized file format";
                        return eResult;
                    }
                    // A first data byte with its high bit set selects EBCDIC, because ASCII bytes
                    // stay below 0x80. Otherwise ASCII is used. The same choice sets enc, which
                    // later decodes every record.
                    if ((chk[4] & 0x80) != 0)
                    {
                        m_eFileEncType = FileEncodingType.EBCDIC;
                        enc = new EBCDICEncoding();
                    }
                    else
                    {
                        m_eFileEncType = FileEncodingType.ASCII;
                        enc = new System.Text.ASCIIEncoding();
                    }
                    nCount = 0;

                    try
                    {
                        int codeline = 0;
                        int cashletter = 0;
                        int bundle = 0;

                        X937Record10 cl = null;
                        BaseRecord b = null;
                        X937Record31 r = null;

                        int nLen;
                        // Each pass reads a 4-byte length and then that many record bytes. A
                        // length of 0 ends the loop, and so does reaching the exact end of the
                        // stream after a record.
                        while ((nLen = br.ReadInt32()) != 0)
                        {
                            nCount++;
                            // lPosInFile is the offset where the current record's data starts. For
                            // example, with a first record of length 80, its data starts at 4, the
                            // next prefix is at 84 and the next data at 88.
                            lPosInFile += 4;

                            // Negative lengths, and lengths longer than the bytes left in the
                            // stream, stop the parse with the record's offset in the message.
                            if (nLen < 0 || nLen > br.BaseStream.Length - br.BaseStream.Position)
                                throw new InvalidDataException("Invalid record length " + nLen.ToString() + " at position " + lPosInFile.ToString() + ".");

                            byte[] buf = new byte[nLen];
                            br.Read(buf, 0, nLen);
                            // The first two decoded characters of the record give its type code,
                            // which RecordFactory uses to build the matching record class.
                            string nextRecordType = enc.GetString(buf, 0, 2);

                            BaseRecord oRec = RecordFactory.GetRecord(nextRecordType, Conn.ConnectionString, m_strFile, m_strFileRestingPath, m_eFileEncType, m_eByteOrder, strHash, this.ChannelID);
                            oRec.Length = nLen;

                            oRec.DBConnectionString = null;
                            oRec.LoadOptions = o;
                            if (oRec != null)
                            {
                                // The record's start offset is stored so the record can be read
                                // again from the file later. SaveX937File relies on this through
                                // ReparseFromFile when ConserveMemory is on.
                                oRec.RecordStartPosition = lPosInFile;
                                oRec.Parse(buf, nLen, enc);
                                oRec.FileEncodingType = m_eFileEncType;
								m_arRecList.Add(oRec);
                            }
                            lPosInFile += nLen;
                            // When a record ends exactly at the end of the stream, the loop stops
                            // after adding it, so that last record skips the per-type step below.
                            if (lPosInFile == br.BaseStream.Length)
                                break;
                            // For a known duplicate, the first record (the 01 header) is written
                            // into the duplicate XML as a whole-file duplicate and reading stops.
                            // The method then returns DuplicateFileError.
                            if (nCount == 1 & bCheckForDuplicates)
                            {
                                BaseRecord oRec01 = oRec;
                                bool bTemp = false;
                                AddToDupXmlStream(null, null, DuplicateType.File, oRec01, ref bTemp, null, ref bTemp, null, ref bTemp, null, ref bTemp, null);
                                break;
                            }
                            switch (oRec.Type)
                            {
                                case X937RecordType.X937Record01:
                                    ((X937Record01)oRec).FileSize = fsX937.Length.ToString();
                                    break;
                                case X937RecordType.X937Record10:
                                    // codeline counts cash letters. A new 10 record also resets
                                    // the bundle counter (cashletter) and the item counter
                                    // (bundle), which restart for this cash letter.
                                    cl = (X937Record10)oRec;
                                    codeline++;
                                    oRec.RelativeIndex = codeline;
                                    cashletter = 0;
                                    bundle = 0;
                                    break;
                                case X937RecordType.X937Record20:
                                    // cashletter counts bundles within the current cash letter.
                                    // For example, the third 20 after a 10 gets RelativeIndex 3,
                                    // and the item counter starts over.
                                    b = oRec;
                                    cashletter++;
                                    oRec.RelativeIndex = cashletter;
                                    bundle = 0;
                                    break;
                                case X937RecordType.X937Record25:
                                    // bundle counts items within the current bundle. 25, 31 and 61
                                    // records share this counter, so their positions are numbered
                                    // together.
                                    bundle++;
                                    oRec.RelativeIndex = bundle;
                                    break;
                                case X937RecordType.X937Record31:
                                    bundle++;
                                    oRec.RelativeIndex = bundle;
                                    r = (X937Record31)oRec;
                                    // The return item takes its business date from the most recent
                                    // 10 record. A 31 that appears before any 10 has no cash
                                    // letter to read and fails the parse.
                                    r.CashLetterBusinessDate = cl.CashLetterBusinessDate;
                                    break;
                                case X937RecordType.X937Record33: // for 63
                                    // A 33 addendum copies its AuxilliaryOnUs onto the most recent
                                    // 31 record. A 33 before any 31 is ignored.
                                    if (r != null)
                                    {
                                        X937Record33 x33 = (X937Record33)oRec;
                                        r.AuxilliaryOnUs = x33.AuxilliaryOnUs;
                                    }
                                    break;
                                case X937RecordType.X937Record61:
                                    bundle++;
                                    oRec.RelativeIndex = bundle;
                                    break;
                                case X937RecordType.X937Record70:
                                    if (b != null)
                                    {
                                        b = null;
                                    }
                                    break;
                                case X937RecordType.X937Record90:
                                    if (cl != null)
                                    {
                                        cl = null;
                                    }
                                    break;
                                case X937RecordType.X937Record26:
                                    break;
                                case X937RecordType.X937Record27:
                                    break;
                                case X937RecordType.X937Record28:
                                    break;
                                case X937RecordType.X937Record32:
                                    break;
                                case X937RecordType.X937Record68:
                                    break;
                                case X937RecordType.X937Record66:
                                    break;
                                case X937RecordType.X937Record75:
                                    break;
                                case X937RecordType.X937Record85:
                                    break;
                                case X937RecordType.X937Record99:
                                    break;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        br.Close();
                        // The error is thrown again with the number of records read added to the
                        // message. The outer catch turns it into ParsingError.
                        throw new System.Exception(ex.Message + " (reads: " + nCount.ToString() + ")");
                    }
                    br.Close();
                    // A duplicate file is reported as DuplicateFileError even though reading
                    // finished normally after the first record.
                    if (bCheckForDuplicates)
                    {
                        m_strErrorMessage = "Unable to load duplicate file.";
                        eResult = ResultCode.DuplicateFileError;
                    }
                    else
                    {
                        eResult = ResultCode.Success;
                    }
                }
                catch (Exception ex)
                {
                 eResult = ResultCode.ParsingError;
                 m_strErrorMessage = string.Format("Num reads {0}  X9.ParseX937File() Parsing Error: {1}",nCount, ex.Message);
                }
            }
            catch(Exception ex)
            {
                eResult = ResultCode.FileIOError;
                m_strErrorMessage = "X9.ParseX937File() IO Error: " + ex.Message;
            }

            // The stream is closed only if it is still open. On the normal paths the readers above
            // have already closed it.
            if (fsX937 != null)
                fsX937.Close();
            return eResult;
        }
        /// <summary>
        /// Returns TooManyDuplicates only when rejection is on and the count exceeds the maximum.
        /// For example, with a maximum of 2, a count of 3 is rejected and a count of 2 passes. A
        /// maximum of 0 selects the message saying duplicates are not allowed at all.
        /// </summary>
        private ResultCode ValidateDuplicates(int duplicateCount, bool rejectFileIfTooManyDuplicates, int maxDuplicatesAllowed)
        {
            var eResult = ResultCode.Success;
            if (rejectFileIfTooManyDuplicates)
            {
                if (duplicateCount > maxDuplicatesAllowed)
                {
                    if (maxDuplicatesAllowed == 0)
                    {
                        eResult = ResultCode.TooManyDuplicates;
                        m_strErrorMessage = string.Format("The file contains duplicate items, and duplicates are not allowed. The file will not be loaded into {0}.", X9Settings.SystemShortName);
                    }
                    else
                    {
                        eResult = ResultCode.TooManyDuplicates;
                        m_strErrorMessage = "Too many duplicates";
                    }
                }
            }
            return eResult;
        }

        private int GetNumberOfFileInstances(string fileHash, long fileSize)
        {
            List<SqlParameter> sa = new List<SqlParameter>(1);
            sa.Add(new SqlParameter("@FileHash", fileHash));
            sa.Add(SqlParameterEx.CreateAsBigInt("@FileSize", fileSize, ParameterDirection.Input));

            int n = DBHelper.ExecuteStoredProc(Conn.ConnectionString, "_X937_01_File_FileCount", sa, "@FileCount");
            sa.Clear();
            return n;
        }
        #region .  Utility  .
        /// <summary>
        /// Returns null for a missing path instead of throwing. Otherwise it opens for reading with
        /// read sharing, so other readers can open the file at the same time.
        /// </summary>
        internal static FileStream OpenForRead(string _FullFileName)
        {
            if (!System.IO.File.Exists(_FullFileName))
                return null;
            else
                return new FileStream(_FullFileName, FileMode.Open, FileAccess.Read, FileShare.Read);
        }

        /// <summary>
        /// True as soon as any 25 (forward item) record is found. A list with only return items, or
        /// an empty list, gives false.
        /// </summary>
        private static bool HasForwardItems(List<BaseRecord> arRecList)
        {
            bool bHasForwardItems = false;
            foreach (BaseRecord oRec in arRecList)
            {
                if (oRec.Type == X937RecordType.X937Record25)
                {
                    bHasForwardItems = true;
                    break;
                }
            }
            return bHasForwardItems;
        }
        #endregion
        #region SAVE: Copying of all loaded records to a SQLServer database "DB"
        /// <summary>
        /// Walks the list backwards and changes only the last 28 record of each forward item. Once
        /// a 28 is changed, bInItem stays false until the item's 25 is passed, and it turns true
        /// again for the previous item's 28s. A 15-character sequence number that starts with six
        /// zeros has those zeros replaced by six spaces, for example "000000123456789" becomes "
        /// 123456789". Other values are left as they are.
        /// </summary>
        private static void ReformatDinInLast28(List<BaseRecord> arRecList)
        {
            bool bInItem = true;
            for (int i = arRecList.Count - 1; i >= 0; i--)
            {
                BaseRecord oRec = arRecList[i];
                if (oRec.Type == X937RecordType.X937Record25)
                    bInItem = true;
                if (bInItem && oRec.Type == X937RecordType.X937Record28)
                {
                    X937Record28 oRec28 = (X937Record28)oRec;
                    string dl = oRec28.EndorsingBankItemSequenceNumber;
                    if (dl.Length == 15 && dl.Substring(0, 6) == "000000")
                        oRec28.EndorsingBankItemSequenceNumber = "      " + dl.Substring(6);

                    bInItem = false;
                }
            }
        }

        /// <summary>
        /// Copies the first cash letter's business date into the first 01 header as its creation
        /// date in YYYYMMDD form, and sets the creation time to "0". If there is no 10 record, or
        /// its date does not convert, the header is left unchanged.
        /// </summary>
        private static void CopyCLDateToFileCreationDate(List<BaseRecord> arRecList)
        {
            DateTime? cashLetterDate = null;

            foreach (BaseRecord oRec in arRecList)
            {
                if (oRec.Type == X937RecordType.X937Record10)
                {
                    cashLetterDate = X9SQLField.ToDateTime(((X937Record10)oRec).CashLetterBusinessDate, true);
                    break;
                }
            }
            if (cashLetterDate != null)
            {
                foreach (BaseRecord oRec in arRecList)
                {
                    if (oRec.Type == X937RecordType.X937Record01)
                    {
                        X937Record01 rec01 = (X937Record01)oRec;
                        rec01.FileCreationDate = X9SQLField.ToYYYYMMDD((DateTime)cashLetterDate);
                        rec01.FileCreationTime = "0";
                        break;

                    }
                }
            }
        }

        /// <summary>
        /// Puts a supplied image into the file ahead of its existing images by copying the first 50
        /// and first 52 records. It replaces the copied 52's image data and resets the copied 50's
        /// image description fields. The new pair is inserted where the first 50 was. Every 10
        /// record's user field becomes "R". Without any 52 record the list stays unchanged and
        /// NoImages is returned.
        /// </summary>
        static ResultCode InsertLetter(List<BaseRecord> arRecList, byte[] gramImage)
        {
            ResultCode result = ResultCode.Success;
            DBLogger log = new DBLogger();
            int ins = -1;
            int cnt = -1;
            X937Record50 x50 = null;
            X937Record52 x52 = null;

            foreach (BaseRecord oRec in arRecList)
            {
                cnt++;
                if (oRec.Type == X937RecordType.X937Record10)
                    ((X937Record10)oRec).UserField = "R";

                // ins stores the list position of the first 50, because the new records are
                // inserted there after the loop ends.
                if (oRec.Type == X937RecordType.X937Record50)
                    if (x50 == null)
                    {
                        ins = cnt;
                        x50 = new X937Record50((X937Record50)oRec);
                        // Set this to the rear image by default, because it should almost always be the largest data area on average, so it needs less reallocation of memory,
                        x50.ViewSideIndicator = "2";
                    }
                if (oRec.Type == X937RecordType.X937Record52)
                    if (x52 == null)
                    {
                        x52 = new X937Record52((X937Record52)oRec);
                    }
            }

            if (x52 != null)
            {
                // The lengths on both copies are set to the supplied image's byte count. Signature
                // and reference key lengths become "0" and the clipping and security fields are
                // reset, so the copied record describes only the new bytes.
                x52.ImageData = gramImage;
                x52.ImageDataLength = x52.ImageData.Length.ToString();
                x52.DigitalSignatureLength = "0";
                x52.ImageReferenceKeyLength = "0";
                
                x52.ResetClippingFields();
                x52.ResetSecurityFields();

                x50.ImageViewDataSize = x52.ImageDataLength;
                x50.ViewSideIndicator = "2";
                x50.ImageIndicator = "1";
                x50.ImageViewFormatIndicator = "00";
                x50.ImageViewCompressionAlgorithmIdentifier = "00";
                x50.DigitalSignatureIndicator = "0";
                x50.DigitalSignatureMethod = "";
                x50.ViewDescriptor = "00";
                x50.StartOfProtectedData = "";
                x50.LengthOfProtectedData = "";
                x50.ImageRecreateIndicator = "";
                x50.SecurityKeySize = "";

                if (X9Settings.TraceSQL)
                    log.LogTechyMessage(string.Format("Gram image inserted into 52 record. Length={0}.", x52.ImageDataLength));
                
                // Both inserts use the same index, so the 52 goes in first and is then pushed
                // forward by the 50. The result is new 50, new 52, then the original first 50.
                arRecList.Insert(ins, x52);
                arRecList.Insert(ins, x50);
            }
            else
            {
                result = ResultCode.NoImages;
            }
            return result;
        }
        /// <summary>
        /// Builds the output file from the database. It finds the ids for a specific item if one is
        /// given and retrieves the records. It then applies the optional date, sequence number and
        /// image changes, and recalculates control totals. Finally it writes the X9.37 file and,
        /// only if that worked, the CSV file. Exceptions become X937FileGenerateError.
        /// </summary>
        internal ResultCode GenerateX937FileFromDB(Export.ExportOptions o, string strOutputFile)
        {
            ResultCode eResult = ResultCode.Success;
            try
            {
                long? lSpecificCLID = null;
                long? lSpecificBundleID = null;
                long? lSpecificForwardItemID = null;
                if (o.SpecificItem != null)
                {
                    var options = DbCommon.GetOptions(X9Settings.ConnectionString);
                    // When the major ids are found for the specific item, the first out value
                    // replaces FileID before the retrieval call.
                    if (DbItem.GetMajorIDs(options, o.SpecificItem, out lSpecificCLID, out lSpecificBundleID, out lSpecificForwardItemID))
                    {
                        if (lSpecificCLID != null)
                        {
                            FileID = lSpecificCLID.Value;
                        }
                    }
                }

                DBLogger log = new DBLogger();
                log.Subject = "Generate From Database";
                log.FileID = o.FileID;

                // Retrieval has to succeed before any preprocessing runs. A failed retrieval
                // returns its own code and message.
                if ((eResult = RetrieveX937FileFromDB(o, FileID, lSpecificBundleID, lSpecificForwardItemID, o.SpecificItem, true, o.RemoveDuplicates)) == ResultCode.Success)
                {
                    //
                    // preprocess records per options
                    //
                    if (o.UseCLBusDateForFileCreationDate)
                    {
                        CopyCLDateToFileCreationDate(m_arRecList);
                    }
                    if (o.Last28sLeadSeqNumWithSpaces)
                    {
                        ReformatDinInLast28(m_arRecList);
                    }
                    if (o.SpecificItem != null && o.InsertLetter)
                    {
                        // The image is inserted only when exporting a single item. A NoImages
                        // result gets its own message, and any non-success result stops the export
                        // before a file is written.
                        if ((eResult = InsertLetter(m_arRecList, o.GramImage)) != ResultCode.Success)
                        {
                            if (eResult == ResultCode.NoImages)
                            {
                                m_strErrorMessage = "Check images are no longer available for the item";
                            }
                            m_eLastOpResultCode = eResult;
                            return eResult;
                        }
                    }

                    // Totals are recalculated after every change above, so the control records
                    // also count records that InsertLetter added.
                    RecalcControlRecords(m_arRecList);
                    //
                    // Process Output for Quality Assurance
                    //
                    if (o.CompareRecord31Counts)
                    {
                        // A mismatch in the return item count is only logged as a warning. The
                        // file is still generated.
                        int nrec31Count = X9File.CountRecords(m_arRecList, X937RecordType.X937Record31);
                        if (nrec31Count != o.Expected31Count)
                        {
                            log.LogWarningMessage(string.Format("The expected return item count does not match.  Expected:{0} Actual:{1}.  File (n={2}) will still be generated.", o.Expected31Count, nrec31Count, o.FileID));
                        }
                    }

                    if ((eResult = X9Export.GenerateX937File(o, strOutputFile, m_arRecList)) == ResultCode.Success)
                    {
                        eResult = X9Export.GenerateCSVFile(o, strOutputFile, m_arRecList);
                    }
                }
            }
            catch (Exception ex)
            {
                eResult = ResultCode.X937FileGenerateError;
                m_strErrorMessage = ex.Message;
            }
            m_eLastOpResultCode = eResult;
            return eResult;
        }

        /// <summary>
        /// Saves the parsed records to the database in file order. First it runs five in-memory
        /// passes: item channels, extra 28 records, image tags, pick list refs and matching info.
        /// Each record is then cloned and linked to its parents, and either saved directly or, for
        /// image groups, queued to a two-worker pool. Duplicate limits are checked after each
        /// direct save. After the pool finishes, item counts are compared with the database and
        /// routing statuses are updated. On any failure the partly saved file is deleted.
        /// </summary>
        internal ResultCode SaveX937File(LoadOptions o, ConnectionInfo conn)
        {
            ResultCode eResult = ResultCode.Success;
            X9User oUser = new X9User(conn);
            int nUserID = oUser.CurrentUser.UserID;
            // Counters, the file id and the error message are reset, so the numbers reported after
            // this call come only from this save.
            m_nRecordsInserted = 0;
            m_nFileID = -1;
            m_nItemCount = 0;
            m_strErrorMessage = string.Empty;
            // An empty list returns NoRecordsPresent before the pool or any generator is created.
            if (m_arRecList.Count == 0)
            {
                eResult = ResultCode.NoRecordsPresent;
                m_strErrorMessage = "No records to save.";
                return eResult;
            }
            DBLogger oDBLog = new DBLogger();
            oDBLog.Subject = Path.GetFileName(o.SourceFileName);
            oDBLog.FileRef = o.FileRef;
            oDBLog.AuditType = EAuditType.FileLoad;
            bool bGoodSave = false;
            // The pool is started with 2 and the FileRef. It must be stopped, which the finally
            // block below does on every path.
            RecordThreadPool oPool = new RecordThreadPool();
            oPool.Start(2, o.FileRef);
            // The three generators are set up once with the connection. They fill in sequence
            // numbers for internal 28s and cash letter and bundle ids that the file leaves blank.
            SeqNumGenerator oSeqGen = new SeqNumGenerator();
            oSeqGen.Format = o.SeqNumFormat;
            oSeqGen.CounterType = o.SeqNumCounterType;
            oSeqGen.DBConnection = Conn.ConnectionString;
            oSeqGen.Init();
            CashLetterGenerator oCLGen = new CashLetterGenerator();
            oCLGen.DBConnection = Conn.ConnectionString;
            oCLGen.Init();
            BundleIDGenerator oBunGen = new BundleIDGenerator();
            oBunGen.DBConnection = Conn.ConnectionString;
            oBunGen.Init();
            ForeignKeyContext fk = new ForeignKeyContext();
            try
            {
                Benchmark bm = new Benchmark();
                // The order of these passes matters. Add28sToRecords inserts records before
                // TagImages and AddPickListRefs index the list. AddPickListRefs also replaces the
                // pick list refs that UpdateItemChannelsAnd25Match wrote.
                UpdateItemChannelsAnd25Match();
                Add28sToRecords(o);
                TagImages(o);
                int num25s, num31s;
                AddPickListRefs(out num25s, out num31s);
                GatherMatchingInfo(o);
                bm.Stop();
                oDBLog.LogTechyMessage(string.Format("Update in memory Records {0}. {1} records.", bm.Duration, m_arRecList.Count));
                fk.VendorIdentifier = VendorIdentifier;
                fk.ChannelID = ChannelID;
                fk.FileRef = FileRef;
                fk.Conn = Conn;
                fk.nUserID = nUserID;
                for (int i = 0; i < m_arRecList.Count; i++)
                {
                    // Each record is saved through a clone. SetForeignKeyInfo fills the clone's
                    // parent id from ids saved earlier in the loop, so records must be handled in
                    // file order.
                    BaseRecord oRec = (BaseRecord)m_arRecList[i].Clone();
                    oRec.LoadOptions = o;
                    SetForeignKeyInfo(oRec, fk);
                    // Internal 28 records added by Add28sToRecords get a generated sequence number
                    // keyed by the database id of their 25, plus the endorsing routing number from
                    // the options. This works because the 25 was saved earlier in the loop.
                    if (oRec.Type == X937RecordType.X937Record28 && o.AutoInsert28Records && o.AutoGenerateSeqNums)
                    {
                        X937Record28 r28 = (X937Record28)oRec;
                        if (r28.IsInternal)
                        {
                            oSeqGen.ID = fk.n25ID;
                            r28.EndorsingBankItemSequenceNumber = oSeqGen.GenerateID();
                            r28.EndorsingBankRoutingNumber = o.EndorsingBankRoutingNum;
                        }
                    }
                    // Item counts and the forward and return flags are updated before the save is
                    // tried, so they include records whose save fails.
                    switch (oRec.Type)
                    {
                        case X937RecordType.X937Record25:
                            m_bContainsForwardItems = true;
                            m_nItemCount++;
                            break;
                        case X937RecordType.X937Record31:
                            m_bContainsReturnItems = true;
                            m_nItemCount++;
                            break;
                        case X937RecordType.X937Record61:
                            m_nItemCount++;
                            break;
                    }
                    // Control totals go into the duplicate XML whenever that document exists. A 70
                    // record also takes the current bundle id as its parent.
                    switch (oRec.Type)
                    {
                        case X937RecordType.X937Record70:
                            InsertControlToXmlStream(oRec);
                            oRec.ForeignKeyID = fk.n20ID;
                            break;
                        case X937RecordType.X937Record90:
                            InsertControlToXmlStream(oRec);
                            break;
                        case X937RecordType.X937Record99:
                            InsertControlToXmlStream(oRec);
                            break;
                    }
                    bGoodSave = false;
                    // A 50 starts an image group made of it and the 52 and 54 records right after
                    // it. The whole group is saved in the background with a copy of the current
                    // parent ids.
                    if (oRec.Type == X937RecordType.X937Record50)
                    {
                        // image records are saved in the background together with their 52/54 records
                        List<BaseRecord> arImageRecs = new List<BaseRecord>(3);
                        // With ConserveMemory on, records that allow late parsing are copied and
                        // read again from the file using enc. The queued copy then carries the
                        // full data.
                        if (o.ConserveMemory && oRec.AllowLateParse)
                        {
                            BaseRecord oCopy = RecordFactory.CopyRecord(oRec);
                            oCopy.ReparseFromFile(FileName, enc);
                            arImageRecs.Add(oCopy);
                        }
                        else
                        {
                            arImageRecs.Add(oRec);
                        }
                        // The scan stops at the first record that is not a 52 or 54, so the group
                        // never takes in the next item's records.
                        for (int j = i + 1; j < m_arRecList.Count; j++)
                        {
                            BaseRecord oNext = m_arRecList[j];
                            if (oNext.Type != X937RecordType.X937Record52 && oNext.Type != X937RecordType.X937Record54)
                                break;
                            if (o.ConserveMemory && oNext.AllowLateParse)
                            {
                                BaseRecord oCopy = RecordFactory.CopyRecord(oNext);
                                oCopy.ReparseFromFile(FileName, enc);
                                arImageRecs.Add(oCopy);
                            }
                            else
                            {
                                arImageRecs.Add(oNext);
                            }
                        }
                        if (arImageRecs.Count > 0)
                        {
                            // The loop index jumps past the grouped records. For example, a 50,
                            // 52, 54 group moves i forward by 2, and the loop's own step then
                            // lands on the record after the 54.
                            i += arImageRecs.Count - 1;
                            RecordThreadObject oThreadObj = new RecordThreadObject();
                            // The batch gets its own ForeignKeyContext copy, so parent ids that
                            // change later in this loop do not affect a batch waiting in the pool.
                            oThreadObj.fk = new ForeignKeyContext(fk);
                            oThreadObj.Options = o;
                            oThreadObj.Records = arImageRecs;
                            oThreadObj.arDuplicateImages = m_arDuplicateImages;
                            oThreadObj.NumDuplicates = NumDuplicates;
                            oThreadObj.NumReturnDuplicates = NumReturnDuplicates;
                            oPool.QueueLoadRecords(oThreadObj);
                        }
                    }
                    else
                    {
                        long nNewID = -1;
                        // Directly saved records that allow late parsing are read again from the
                        // file into a copy, and the copy is saved. Its new id is taken from the
                        // copy.
                        if (o.ConserveMemory && oRec.AllowLateParse)
                        {
                            BaseRecord oCopy = RecordFactory.CopyRecord(oRec);
                            oCopy.ReparseFromFile(FileName, enc);
                            bGoodSave = oCopy.Save();
                            nNewID = oCopy.ID;
                            if (oRec.Type == X937RecordType.X937Record25)
                            {
                                // The duplicate flag is copied from the saved copy back to oRec,
                                // because the 25 case below reads it from oRec.
                                X937Record25 rec25 = (X937Record25)oRec;
                                X937Record25 copy25 = (X937Record25)oCopy;
                                rec25.IngestedAsDuplicate = copy25.IngestedAsDuplicate;
                            }
                        }
                        else
                        {
                            bGoodSave = oRec.Save();
                            nNewID = oRec.ID;
                        }
                        // Parent ids and duplicate checks change only after a successful save. A
                        // failed save leaves the ids as they were and does not stop the loop by
                        // itself.
                        if (bGoodSave)
                        {
                            m_nRecordsInserted++;
                            switch (oRec.Type)
                            {
                                case X937RecordType.X937Record01:
                                    // Saving the 01 gives the file id, which is used for the count
                                    // comparison and routing updates below, and for deleting the
                                    // partial file on failure.
                                    fk.n01ID = nNewID;
                                    m_nFileID = fk.n01ID;
                                    break;
                                case X937RecordType.X937Record10:
                                    fk.n10ID = nNewID;
                                    // A cash letter saved without an id gets one generated from
                                    // its new database id and written with X9Update.
                                    if (string.IsNullOrEmpty(((X937Record10)oRec).CashLetterID))
                                    {
                                        oCLGen.ID = fk.n10ID;
                                        X9Update.UpdateCashLetter(Conn, fk.n10ID, oCLGen.GenerateID());
                                    }
                                    break;
                                case X937RecordType.X937Record20:
                                    fk.n20ID = nNewID;
                                    // A bundle saved without an id gets one the same way, from its
                                    // new database id.
                                    if (string.IsNullOrEmpty(((X937Record20)oRec).BundleID))
                                    {
                                        oBunGen.ID = fk.n20ID;
                                        X9Update.UpdateBundleID(Conn, fk.n20ID, oBunGen.GenerateID());
                                    }
                                    break;
                                case X937RecordType.X937Record25:
                                    fk.n25ID = nNewID;
                                    // Progress is logged when the item count is a multiple of the
                                    // interval. For example, an interval of 500 logs at items 500,
                                    // 1,000 and so on. num25s, from AddPickListRefs, is the total.
                                    if (m_nItemCount % X9Settings.LoadProgressItemInterval == 0)
                                    {
                                        Benchmark bmProgress = new Benchmark();
                                        bmProgress.StartTime = bm.StartTime;
                                        oDBLog.Benchmark = bmProgress.Duration + " so far";
                                        oDBLog.LogInformationMessage(string.Format("Loaded {0} of {1} items. Loading remaining {2} items...", m_nItemCount, num25s, num25s - m_nItemCount));
                                    }
                                    if (((X937Record25)oRec).IngestedAsDuplicate == "1")
                                    {
                                        NumDuplicates.Inc();
                                    }
                                    break;
                                case X937RecordType.X937Record31:
                                    fk.n31ID = nNewID;
                                    if (m_nItemCount % X9Settings.LoadProgressReturnItemInterval == 0)
                                    {
                                        Benchmark bmReturnProgress = new Benchmark();
                                        bmReturnProgress.StartTime = bm.StartTime;
                                        oDBLog.Benchmark = bmReturnProgress.Duration + " so far";
                                        oDBLog.LogInformationMessage(string.Format("Loaded {0} of {1} return items. Loading remaining {2} return items...", m_nItemCount, num31s, num31s - m_nItemCount));
                                    }
                                    // Each saved return item is checked for a stored return with
                                    // the same ReturnRef and marked as a duplicate if one exists.
                                    // It is then set to waiting for routing with no review
                                    // reservation.
                                    SqlOptions oOptions = new SqlOptions(conn) { LogOn = false, UserID = nUserID };
                                    ItemIdentifier returnItem = new ItemIdentifier(EItemType.ReturnItem, nNewID);
                                    ItemUpdateInfo uInfo = new ItemUpdateInfo();
                                    X937Record31 rec31 = (X937Record31)oRec;
                                    uInfo.IsReturnDuplicate = false;
                                    if (DbItem.IsDuplicateReturnRef(oOptions, rec31.ReturnRef))
                                    {
                                        uInfo.IsReturnDuplicate = true;
                                        NumReturnDuplicates.Inc();
                                        // When rejection is on and the count is already over the
                                        // limit, the error log names the ReturnRef.
                                        // ValidateDuplicates below then ends the loop.
                                        if (o.RejectFileIfTooManyDuplicates && NumReturnDuplicates.Value > o.MaxReturnDuplicatesAllowed)
                                        {
                                            oDBLog.LogErrorMessage("At least one duplicate return item found for " + rec31.ReturnRef.ToString());
                                        }
                                    }
                                    DbItem.UpdateItem(oOptions, uInfo);
                                    ItemUpdateExInfo uExInfo = new ItemUpdateExInfo();
                                    uExInfo.UserID = nUserID;
                                    uExInfo.ItemIdentifier = returnItem;
                                    uExInfo.RoutingStatus = ERoutingStatus.Waiting;
                                    DbItem.SetReviewOrder(oOptions, returnItem, EReservation.NoRequirement);
                                    DbItem.UpdateItemEx(oOptions, uExInfo);
                                    // In this system mode the unmatched queue's business unit must
                                    // exist in settings. Without it the exception fails the load
                                    // and the partial file is deleted.
                                    if (X9Settings.SystemMode == ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards && X9Settings.GetBusinessUnit(X9Settings.RoutingRules.UnmatchedQueue.ItemCategoryID) == null)
                                    {
                                        throw new Exception("Unable to get Savings And Checking business queue from settings.");
                                    }
                                    break;
                                case X937RecordType.X937Record61:
                                    fk.n61ID = nNewID;
                                    break;
                                case X937RecordType.X937Record50:
                                    fk.n50ID = nNewID;
                                    break;
                                case X937RecordType.X937Record26:
                                    break;
                                case X937RecordType.X937Record27:
                                    break;
                                case X937RecordType.X937Record28:
                                    break;
                            }
                            // Both limits are checked after every successful direct save. The
                            // first breach leaves the loop with TooManyDuplicates, and the finally
                            // block deletes the partial file.
                            eResult = ValidateDuplicates(NumDuplicates.Value, o.RejectFileIfTooManyDuplicates, o.MaxDuplicatesAllowed);
                            if (eResult != ResultCode.Success)
                                break;
                            eResult = ValidateDuplicates(NumReturnDuplicates.Value, o.RejectFileIfTooManyDuplicates, o.MaxReturnDuplicatesAllowed);
                            if (eResult != ResultCode.Success)
                                break;
                        }
                        oRec = null;
                    }
                }
                // The background image saves must finish before the item counts below are compared
                // with the database. An image batch that stopped on an exception fails the load.
                if (!oPool.WaitAll() && eResult == ResultCode.Success)
                {
                    // Pool failure is reported only when the main loop had succeeded, so an
                    // earlier code such as TooManyDuplicates is kept.
                    m_strErrorMessage = "Failed to properly load the file's images into the database, so file was deleted before items were routed.";
                    eResult = ResultCode.DBLoadingError;
                }
                if (eResult == ResultCode.Success)
                {
                    long n25s, n31s;
                    // The numbers of 25 and 31 records in memory must match the forward and return
                    // item counts stored for the file. Any difference fails the load with both
                    // totals in the message.
                    CountItems(out n25s, out n31s);
                    long nDB25s = X9Maintain.ForwardItemCount(m_nFileID);
                    long nDB31s = X9Maintain.ReturnItemCount(m_nFileID);
                    if (n25s != nDB25s || n31s != nDB31s)
                    {
                        m_strErrorMessage = string.Format("Failed to properly load file into the database, so file was deleted before items were routed. No items were adjusted or put on hold. No notes were posted. File contained {0} items and {1} items were loaded in the database. ", n25s + n31s, nDB25s + nDB31s);
                        eResult = ResultCode.DBLoadingError;
                    }
                }
                if (eResult == ResultCode.Success)
                {
                    // Routing statuses are updated only after the image saves and the count check
                    // have both succeeded.
                    X9Item.UpdateRoutingStatuses(Conn, FileID, ERoutingStatus.NotProcessed, ERoutingStatus.Processed, EMatchType.Unmatched, true);
                    X9Item.UpdateRoutingStatuses(Conn, FileID, ERoutingStatus.NotProcessed, ERoutingStatus.Waiting, EMatchType.Unmatched, false);
                }
            }
            catch (Exception ex)
            {
                // The last record type reached is added to the message so the failing record kind
                // is known. A code already set to failure is kept.
                m_strErrorMessage = ex.Message + " " + fk.eLastRecordType.ToString();
                if (eResult == ResultCode.Success)
                    eResult = ResultCode.DBLoadingError;
                // A transaction left on the shared connection is rolled back. If the rollback
                // fails, its message is put in front of the error text.
                if (Conn.SqlTrans != null)
                {
                    try
                    {
                        Conn.SqlTrans.Rollback();
                    }
                    catch (Exception exRollback)
                    {
                        m_strErrorMessage = "Unable to rollback. " + exRollback.Message + " " + m_strErrorMessage;
                    }
                }
                // The exception is thrown again to LoadFileToDB. The finally block below still
                // stops the pool and deletes the partial file first.
                throw;
            }
            finally
            {
                // The pool is stopped and the result recorded on every path, including the
                // rethrow.
                oPool.Stop();
                LastOperationResult = eResult;
                // remove the partially loaded file
                if (eResult != ResultCode.Success && fk.n01ID != -1)
                {
                    // A failed save whose 01 header was stored is deleted through
                    // X9Maintain.DeleteFile. A failed delete only adds to the error message.
                    try
                    {
                        X9Maintain.DeleteFile(Conn, fk.n01ID, false);
                    }
                    catch (Exception exDelete)
                    {
                        m_strErrorMessage = "Unable to delete partial file. " + exDelete.Message + " " + m_strErrorMessage;
                    }
                }
            }
            return eResult;
        }
        #endregion

        #region INSERT: Duplicate Files

        /// <summary>
        /// Writes the totals of a bundle, cash letter or file control record into the Duplicate XML.
        /// </summary>
        /// <param name="oCntl"></param>
        private void InsertControlToXmlStream(BaseRecord oCntl)
        {
            // Copies a control record's item count and total amount onto the matching node of the
            // duplicate XML. A 70 goes to the last bundle, a 90 to the last cash letter and a 99
            // to the file node. It does nothing when no duplicate document exists yet.
            if ((oCntl != null) && (m_oDuplicateXml != null))
            {
                string strCount = "";
                string strAmt = "";
                XmlNode oDocNd = null;
                string strXPath = "";

                switch (oCntl.Type)
                {
                    case X937RecordType.X937Record70:
                        X937Record70 r70 = (X937Record70)oCntl;
                        // The count is trimmed and converted, which drops leading zeros: "0000042"
                        // becomes "42". Count text that is not a whole number throws here.
                        strCount = Convert.ToInt32(r70.ItemsWithinBundleCount.Trim()).ToString();
                        strAmt = r70.DisplayFormattedData((int)X937Record70Field.BundleTotalAmount);
                        // [last()] points at the bundle and cash letter added most recently, which
                        // are the ones this control record closes.
                        strXPath = "Duplicates/File/CashLetters/CashLetter[last()]/Bundles/Bundle[last()]";

                        oDocNd = m_oDuplicateXml.SelectSingleNode(strXPath);
                        break;
                    case X937RecordType.X937Record90:
                        X937Record90 r90 = (X937Record90)oCntl;
                        strCount = Convert.ToInt32(r90.ItemsWithinCashLetterCount.Trim()).ToString();
                        strAmt = r90.DisplayFormattedData((int)X937Record90Field.CashLetterTotalAmount);
                        strXPath = "Duplicates/File/CashLetters/CashLetter[last()]";

                        oDocNd = m_oDuplicateXml.SelectSingleNode(strXPath);
                        break;
                    case X937RecordType.X937Record99:
                        X937Record99 r99 = (X937Record99)oCntl;
                        strCount = Convert.ToInt32(r99.TotalItemCount.Trim()).ToString();
                        strAmt = r99.DisplayFormattedData((int)X937Record99Field.FileTotalAmount);
                        strXPath = "Duplicates/File";

                        oDocNd = m_oDuplicateXml.SelectSingleNode(strXPath);
                        break;
                }
                if (oDocNd != null)
                {
                    SetAttribute(oDocNd, "TotalItemCount", strCount);
                    SetAttribute(oDocNd, "TotalItemAmt", strAmt);
                }
            }
        }

        /// <summary>
        /// Adds a duplicate entry to the Duplicate Xml for a particular File/Cashletter/Bundle/Item record or
        /// the current file etc being processed.
        /// </summary>
        /// <param name="sqlConn"></param>
        /// <param name="sqlTrans"></param>
        /// <param name="eDupType"></param>
        /// <param name="oFileHdr"></param>
        /// <param name="bFileAdded"></param>
        /// <param name="oCLHdr"></param>
        /// <param name="bCLAdded"></param>
        /// <param name="oBunHdr"></param>
        /// <param name="bBunAdded"></param>
        /// <param name="oItem"></param>
        /// <param name="bItemAdded"></param>
        /// <param name="o52"></param>
        private void AddToDupXmlStream(SqlConnection sqlConn, SqlTransaction sqlTrans, DuplicateType eDupType
                                        , BaseRecord oFileHdr, ref bool bFileAdded, BaseRecord oCLHdr, ref bool bCLAdded
                                        , BaseRecord oBunHdr, ref bool bBunAdded, BaseRecord oItem, ref bool bItemAdded
                                        , X937Record52 o52)
        {
            try
            {
                // Every call builds the full template: one file, one cash letter, one bundle, one
                // item and their original-entry placeholders, all with empty attributes.
                StringBuilder sb = new StringBuilder();
                sb.Append("<?xml version='1.0' encoding='utf-8' ?>");
                sb.Append("<Duplicates Type=''>");
                sb.Append("<File Type='X937' Name='' OriginRoutingNum='' DestRoutingNum='' ReceivedDate='' TotalItemCount='' TotalItemAmount=''>");
                sb.Append("<OriginalFiles>");
                sb.Append("<OriginalFile Name='' ReceivedDate='' ></OriginalFile>");
                sb.Append("</OriginalFiles>");
                sb.Append("<CashLetters>");
                sb.Append("<CashLetter PosInFile='' CLID='' CollectionType='' InstRoutingNum='' DestRoutingNum='' TotalItemCount='' TotalItemAmount=''>");
                sb.Append("<Bundles>");
                sb.Append("<Bundle PosInCL='' BunID='' BusinessDate='' CollectionType='' TotalItemCount='' TotalItemAmount='' >");
                sb.Append("<Items>");
                sb.Append("<Item PosInBun='' DuplicateType='' SequenceNum='' PayorRoutingNum='' Amount='' URL=''>");
                sb.Append("<OriginalItems>");
                sb.Append("<OriginalItem ReceivedDate='' FileName='' CLID='' BundleID='' BusinessDate='' CollectionType='' SequenceNum='' URL=''></OriginalItem>");
                sb.Append("</OriginalItems>");
                sb.Append("</Item>");
                sb.Append("</Items>");
                sb.Append("</Bundle>");
                sb.Append("</Bundles>");
                sb.Append("</CashLetter>");
                sb.Append("</CashLetters>");
                sb.Append("</File>");
                sb.Append("</Duplicates>");

                XmlDocument oDupTempXml = null;

                // The first call keeps the template as the duplicate document. Later calls load it
                // into a separate document, which is used as a source of empty cash letter nodes.
                if (m_oDuplicateXml == null)
                {
                    {
                        m_oDuplicateXml = new XmlDocument();
                        m_oDuplicateXml.LoadXml(sb.ToString());
                    }
                }
                else
                {
                    oDupTempXml = new XmlDocument();
                    oDupTempXml.LoadXml(sb.ToString());
                }

                string sXPath = string.Empty;
                XmlNode oDocNd = null;
                XmlAttribute oDocAtt = null;

                //=== add duptype stuff to Duplicates level
                //
                sXPath = "Duplicates";
                oDocNd = m_oDuplicateXml.SelectSingleNode(sXPath);
                if (oDocNd != null)
                {
                    oDocAtt = oDocNd.Attributes["Type"];
                    if (oDocAtt != null)
                    {
                        String strType = oDocAtt.InnerText;

                        // The duplicate type is added to a comma-separated list on the root only
                        // if its name is not already found in that text. For example, "File"
                        // followed by "Image" gives "File, Image".
                        if (strType.IndexOf(eDupType.ToString()) == -1)
                        {
                            if (strType != string.Empty)
                            {
                                strType += ", ";
                            }
                            strType += eDupType.ToString();

                            SetAttribute(oDocNd, "Type", strType);
                        }
                    }
                }

                oDocNd = null;
                oDocAtt = null;

                //=== insert the File header duplicate information
                if (!bFileAdded)
                {
                    // The file node is filled only once per document, guarded by bFileAdded. The
                    // destination routing number is written to both routing attributes.
                    X937Record01 o01 = (X937Record01)oFileHdr;

                    sXPath = "Duplicates/File";
                    oDocNd = m_oDuplicateXml.SelectSingleNode(sXPath);
                    //
                    // This should never be null, because the node is added in the statement above.  However, refactoring might change that in the future.
                    //
                    if (oDocNd != null)
                    {
                        SetAttribute(oDocNd, "Name", o01.FileName.Trim());
                        SetAttribute(oDocNd, "OriginRoutingNum", o01.ImmediateDestinationRoutingNumber.Trim());
                        SetAttribute(oDocNd, "DestRoutingNum", o01.ImmediateDestinationRoutingNumber.Trim());
                        SetAttribute(oDocNd, "ReceivedDate", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                        SetAttribute(oDocNd, "TotalItemCount", "");
                        SetAttribute(oDocNd, "TotalItemAmount", "");

                        // A whole-file duplicate keeps no cash letter detail. The stored files
                        // with the same hash are listed as originals, and the counts and amount
                        // are taken from the first stored file that has them.
                        if (eDupType == DuplicateType.File)
                        {
                            //
                            // If this is a whole file duplicate then delete the CashLetters and bring the original files and total item
                            // Amount and Total Item Count from database
                            //
                            sXPath = "Duplicates/File/CashLetters";
                            XmlNode oCLsNd = m_oDuplicateXml.SelectSingleNode(sXPath);

                            oDocNd.RemoveChild(oCLsNd);

                            StringBuilder strSql = new StringBuilder();
                            strSql.Append("SELECT filehdr.FileID ,FileName ,RecdDttm ,TotalItemCount ,FileTotalAmt ");
                            strSql.Append("FROM _X937_01_File filehdr INNER JOIN _X937_99_FileControl filecont ON filehdr.FileID = filecont.FileID ");
                            strSql.Append("WHERE FileHash = @FileHash ");
                            strSql.Append("ORDER BY RecdDttm, FileName");

                            List<SqlParameter> arParams = new List<SqlParameter>();
                            // A null hash is sent as DBNull, so the comparison in the query
                            // matches no rows.
                            arParams.Add(new SqlParameter("@FileHash", (object)o01.FileHash ?? DBNull.Value));
                            SqlDataReader oDataRdr = DBHelper.GetReader(Conn, strSql.ToString(), CommandType.Text, arParams);

                            string strTotalItemCount = string.Empty;
                            string strTotalItemAmt = string.Empty;

                            // Each stored copy of the file adds one original-file entry, in order
                            // of received time and then name.
                            while (oDataRdr.Read())
                            {
                                if (!oDataRdr.IsDBNull(oDataRdr.GetOrdinal("TotalItemCount")) && strTotalItemCount == string.Empty)
                                {
                                    strTotalItemCount = oDataRdr["TotalItemCount"].ToString();
                                }
                                if (!oDataRdr.IsDBNull(oDataRdr.GetOrdinal("FileTotalAmt")) && strTotalItemAmt == string.Empty)
                                {
                                    strTotalItemAmt = oDataRdr["FileTotalAmt"].ToString();
                                }

                                string strName = oDataRdr["FileName"].ToString();
                                string strReceivedDt = oDataRdr.GetDateTime(oDataRdr.GetOrdinal("RecdDttm")).ToString("yyyy-MM-dd HH:mm:ss");

                                sXPath = "OriginalFiles";
                                XmlNode oOrgFilesNd = oDocNd.SelectSingleNode(sXPath);
                                XmlNode oOrgFileNd = null;
                                bool bAddOrgFile = false;

                                // The template's single placeholder is reused if its first
                                // attribute is still empty. After that, a clone of the first child
                                // is appended for each further row.
                                if ((oOrgFilesNd.ChildNodes.Count == 1) && (oOrgFilesNd.ChildNodes[0].Attributes[0].InnerText == string.Empty))
                                {
                                    oOrgFileNd = oOrgFilesNd.ChildNodes[0];
                                    bAddOrgFile = false;
                                }
                                else
                                {
                                    oOrgFileNd = oOrgFilesNd.ChildNodes[0].CloneNode(true);
                                    bAddOrgFile = true;
                                }

                                SetAttribute(oOrgFileNd, "Name", strName);
                                SetAttribute(oOrgFileNd, "ReceivedDate", strReceivedDt);

                                if (bAddOrgFile)
                                {
                                    oOrgFilesNd.AppendChild(oOrgFileNd);
                                }
                            }

                            if (strTotalItemCount != string.Empty)
                            {
                                SetAttribute(oDocNd, "TotalItemCount", strTotalItemCount);
                            }
                            if (strTotalItemAmt != string.Empty)
                            {
                                try {
                                    // A total that converts to a decimal is shown in currency
                                    // format for the current culture. Text that does not convert
                                    // is kept as stored.
                                    decimal d = Convert.ToDecimal(strTotalItemAmt);
                                    strTotalItemAmt = string.Format("{0:C}", d);
                                }catch
                                {
                                    // do nothing; attributes originally stored as string; if those string are not ammounts, no formatting is done
                                }
                                SetAttribute(oDocNd, "TotalItemAmount", strTotalItemAmt);
                            }
                            // Whole-file duplicates stop here, so bFileAdded is never set and the
                            // cash letter, bundle and item headers are not read. This is why the
                            // parse can pass null for them.
                            return;
                        }
                        else
                        {
                            //
                            // Remove original files if not whole file duplicate because we are not getting the original dates
                            //
                            sXPath = "OriginalFiles";
                            XmlNode oOrgFilesNd = oDocNd.SelectSingleNode(sXPath);
                            // For other duplicate types the original-files section is removed,
                            // because no original dates are looked up for it.
                            oDocNd.RemoveChild(oOrgFilesNd);
                        }
                    }
                    bFileAdded = true;
                }

                oDocNd = null;
                oDocAtt = null;

                if (!bCLAdded)
                {
                    // The first cash letter fills the empty template node. Later ones are cloned
                    // from the temporary template document.
                    X937Record10 o10 = (X937Record10)oCLHdr;

                    sXPath = "Duplicates/File/CashLetters";
                    XmlNode oCLsNd = m_oDuplicateXml.SelectSingleNode(sXPath);
                    
                    XmlNode oCLNd = null;
                    bool bAddCL = false;

                    if ((oCLsNd.ChildNodes.Count == 1) && (oCLsNd.ChildNodes[0].Attributes[0].InnerText == string.Empty))
                    {
                        oCLNd = oCLsNd.ChildNodes[0];
                        bAddCL = false;
                    }
                    else
                    {
                        // A node cloned from the temporary document still belongs to that
                        // document, so it is imported below before being appended to the duplicate
                        // document.
                        oCLNd = oDupTempXml.SelectSingleNode(sXPath).ChildNodes[0].CloneNode(true);
                        bAddCL = true;
                    }

                    SetAttribute(oCLNd, "PosInFile", o10.RelativeIndex.ToString());
                    SetAttribute(oCLNd, "CLID", o10.CashLetterID.Trim());
                    SetAttribute(oCLNd, "CollectionType", o10.CollectionTypeIndicator.Trim());
                    SetAttribute(oCLNd, "InstRT", o10.ECEInstitutionRoutingNumber.Trim());
                    SetAttribute(oCLNd, "DestRT", o10.DestinationRoutingNumber.Trim());
                    SetAttribute(oDocNd, "TotalItemCount", "");
                    SetAttribute(oDocNd, "TotalItemAmt", "");

                    if (bAddCL)
                    {
                        oCLsNd.AppendChild(m_oDuplicateXml.ImportNode(oCLNd, true));
                    }

                    bCLAdded = true;
                }

                //=== insert the bundle information for this duplicate item
                if (!bBunAdded)
                {
                    // Bundles go under the last cash letter. The business date is read through its
                    // display form, so a date that does not convert throws and is swallowed by the
                    // catch at the end of this method.
                    X937Record20 o20 = (X937Record20)oBunHdr;

                    sXPath = "Duplicates/File/CashLetters/CashLetter[last()]/Bundles";
                    XmlNode oBunsNd = m_oDuplicateXml.SelectSingleNode(sXPath);

                    XmlNode oBunNd = null;
                    bool bAddBun = false;

                    if ((oBunsNd.ChildNodes.Count == 1) && (oBunsNd.ChildNodes[0].Attributes[0].InnerText == string.Empty))
                    {
                        oBunNd = oBunsNd.ChildNodes[0];
                        bAddBun = false;
                    }
                    else
                    {
                        oBunNd = oBunsNd.ChildNodes[0].CloneNode(true);
                        bAddBun = true;
                    }

                    SetAttribute(oBunNd, "PosInCL", o20.RelativeIndex.ToString());
                    SetAttribute(oBunNd, "BunID", o20.BundleID.Trim());
                    String sDate = o20.DisplayFormattedData((int)X937Record20Field.BundleBusinessDate);
                    SetAttribute(oBunNd, "BusinessDt", Convert.ToDateTime(sDate).ToString("yyyy-MM-dd"));
                    SetAttribute(oBunNd, "CollectionType", o20.CollectionTypeIndicator.Trim());
                    SetAttribute(oDocNd, "TotalItemCount", "");
                    SetAttribute(oDocNd, "TotalItemAmt", "");

                    if (bAddBun)
                    {
                        oBunsNd.AppendChild(oBunNd);
                    }

                    bBunAdded = true;
                }

                //=== insert the item information for this duplicate item
                if (!bItemAdded)
                {
                    //
                    // Get the amount key and item sequencing information
                    //
                    string sStrAmt = "";
                    string sStrPayorRT = "";
                    string sStrItemSeqNum = "";
                    string sStrPosInBun = "";

                    // Only 25 and 31 items fill the amount, routing and sequence values. Other
                    // types leave them empty.
                    switch (oItem.Type)
                    {
                        case X937RecordType.X937Record25:
                            X937Record25 o25 = (X937Record25)oItem;
                            sStrPosInBun = o25.RelativeIndex.ToString();
                            sStrAmt = o25.DisplayFormattedData((int)ELoadItemFieldOrdinal.ItemAmtFromMicr);
                            sStrPayorRT = o25.PayorBankRoutingNumber.Trim();
                            sStrItemSeqNum = o25.ECEInstitutionItemSequenceNumber.Trim();
                            break;
                        case X937RecordType.X937Record31:
                            X937Record31 o31 = (X937Record31)oItem;
                            sStrPosInBun = o31.RelativeIndex.ToString();
                            sStrAmt = o31.DisplayFormattedData(5); // @ItemAmt, entry 5 of X937Record31's field table
                            sStrPayorRT = o31.PayorBankRoutingNumber.Trim();
                            sStrItemSeqNum = o31.ECEInstitutionItemSequenceNumber.Trim();
                            break;
                    }

                    sXPath = "Duplicates/File/CashLetters/CashLetter[last()]/Bundles/Bundle[last()]/Items";
                    XmlNode oItemsNd = m_oDuplicateXml.SelectSingleNode(sXPath);

                    XmlNode oDupItemNd = null;
                    bool bAddItem = false;

                    if ((oItemsNd.ChildNodes.Count == 1) && (oItemsNd.ChildNodes[0].Attributes[0].InnerText == string.Empty))
                    {
                        oDupItemNd = oItemsNd.ChildNodes[0];
                        bAddItem = false;
                    }
                    else
                    {
                        // A cloned item keeps just one original-item child, with all attributes
                        // cleared, so earlier originals are not copied into the new item.
                        oDupItemNd = oItemsNd.ChildNodes[0].CloneNode(true);

                        //
                        // Remove the original items xml which we will not be using the template for
                        //                       
                        if (oDupItemNd.ChildNodes[0].ChildNodes.Count > 1)
                        {
                            XmlNode oOrigItem = oDupItemNd.ChildNodes[0].ChildNodes[0].CloneNode(true);
                            oDupItemNd.ChildNodes[0].RemoveAll();
                            oDupItemNd.ChildNodes[0].AppendChild(oOrigItem);
                        }

                        //
                        // Clear the template data so that we don't see it in the duplicates file
                        //
                        foreach (XmlAttribute att in oDupItemNd.ChildNodes[0].ChildNodes[0].Attributes)
                        {
                            att.InnerText = string.Empty;
                        }

                        bAddItem = true;
                    }

                    //
                    // Fill the item information
                    //
                    SetAttribute(oDupItemNd, "PosInBun", sStrPosInBun);
                    SetAttribute(oDupItemNd, "DupType", eDupType.ToString());
                    SetAttribute(oDupItemNd, "PayorRT", sStrPayorRT);
                    SetAttribute(oDupItemNd, "SeqNum", sStrItemSeqNum);
                    SetAttribute(oDupItemNd, "Amt", sStrAmt);

                    if (bAddItem)
                    {
                        oItemsNd.AppendChild(oDupItemNd);
                    }

                    //
                    // Get the original item data
                    //
                    GetDuplicateItemData(sqlConn, sqlTrans, eDupType, oItem, oDupItemNd, o52.ImageDataHash, o52.IXImageDataHash);
                    // o52 must not be null when an item is added, because its two image hashes are
                    // passed on for the lookup of original items.
                    bItemAdded = true;
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Gets the duplicate item data for the current File/cashLetter/bundle/item being processed
        /// </summary>
        /// <param name="sqlConn"></param>
        /// <param name="sqlTrans"></param>
        /// <param name="eDupType"></param>
        /// <param name="oItem"></param>
        /// <param name="oDupItemNd"></param>
        private void GetDuplicateItemData(SqlConnection sqlConn, SqlTransaction sqlTrans, DuplicateType eDupType
                                        , BaseRecord oItem, XmlNode oDupItemNd, string strImageHash, string strIXImageHash)
        {
            // Lists earlier stored items whose images match this one and adds them as original
            // items under the duplicate item node. Only image duplicates build a query. Other
            // duplicate types leave the SQL empty, and nothing is read.
            string strRecName = string.Empty;
            string strItemIDName = string.Empty;

            switch (oItem.Type)
            {
                case X937RecordType.X937Record25:
                    strRecName = "_X937_25_Item";
                    strItemIDName = "ItemID";
                    break;
                case X937RecordType.X937Record31:
                    strRecName = "_X937_31_ReturnItem";
                    strItemIDName = "ReturnItemID";
                    break;
            }
            
            string strSql = string.Empty;
            StringBuilder sb = new StringBuilder();
            List<SqlParameter> arParams = new List<SqlParameter>();

            // The table and id column come from the item type, so 25 items search forward items
            // and 31 items search return items.
            if (eDupType == DuplicateType.Image)
            {
                sb.AppendFormat("SELECT DISTINCT fl.RecdDttm ,fl.FileName ,cl.CashLetterID ,bun.X937BundleID ,bun.BusinessDt, bun.CollectionTypeIndicator ,itm.SequenceNum  ,itm.{0} ", strItemIDName);
                sb.AppendFormat("FROM _X937_52_ImageViewData imgdata INNER JOIN _X937_50_ImageViewDetails imgdet ON imgdet.ImgDetailID = imgdata.ImgDetailID INNER JOIN {0} itm ON itm.{1} = imgdet.{1} ", strRecName, strItemIDName);
                sb.Append("INNER JOIN _X937_20_Bundle bun ON bun.BundleID = itm.BundleID INNER JOIN _X937_10_CashLetter cl ON cl.CLID = bun.CLID INNER JOIN _X937_01_File fl ON fl.FileID = cl.FileID ");
                sb.Append("WHERE imgdata.IXImageDataHash = @IXImageDataHash ");
                sb.Append("AND imgdata.ImageDataHash = @ImageDataHash ");
                // Both image hashes must match. The current item is left out by its id, and items
                // in files flagged for deletion are skipped.
                sb.AppendFormat("AND itm.{0} <> @ItemID ", strItemIDName);
                sb.Append("AND COALESCE(fl.FlagForDeletion, 0) = 0 ");
                sb.Append("ORDER BY fl.RecdDttm ,fl.FileName ,cl.CashLetterID ,bun.X937BundleID ,bun.BusinessDt");
                arParams.Add(new SqlParameter("@IXImageDataHash", (object)strIXImageHash ?? DBNull.Value));
                arParams.Add(new SqlParameter("@ImageDataHash", (object)strImageHash ?? DBNull.Value));
                arParams.Add(new SqlParameter("@ItemID", oItem.ID));

                strSql = sb.ToString();
            }

            if (strSql != string.Empty)
            {
                SqlDataReader oQryResult;
                
                oQryResult = DBHelper.GetReader(Conn, strSql, CommandType.Text, arParams);

                while (oQryResult.Read())
                {
                    string sStrReceivedDt = string.Empty;
                    string sStrFileName = string.Empty;
                    string sStrCLID = string.Empty;
                    string sStrBunID = string.Empty;
                    string sStrBunBusDt = string.Empty;
                    string sStrBunCollTypeInd = string.Empty;
                    string sStrItemSeqNum = string.Empty;

                    // If reading any column fails, that value and the ones after it stay empty.
                    // The node is still written with whatever was read.
                    try
                    {
                        sStrReceivedDt = oQryResult.GetDateTime(oQryResult.GetOrdinal("RecdDttm")).ToString("yyyy-MM-dd HH:mm:ss");
                        sStrFileName = oQryResult["FileName"].ToString();
                        sStrCLID = oQryResult["CashLetterID"].ToString();
                        sStrBunID = oQryResult["X937BundleID"].ToString();
                        sStrBunBusDt = oQryResult.GetDateTime(oQryResult.GetOrdinal("BusinessDt")).ToString("yyyy-MM-dd");
                        sStrBunCollTypeInd = oQryResult["CollectionTypeIndicator"].ToString();
                        sStrItemSeqNum = oQryResult["SequenceNum"].ToString();
                    }
                    catch (Exception)
                    {
                        // The handling of this exception is okay, because there is at least one attribute which has a value which
                        // will not be set to empty string
                    }

                    string sXPath = "OriginalItems";
                    XmlNode oOrgItemsNd = oDupItemNd.SelectSingleNode(sXPath);

                    XmlNode oOrgItemNd = null;
                    bool bAddItem = false;

                    // The same rule as for files: reuse the single empty placeholder first, then
                    // clone it for each further row.
                    if ((oOrgItemsNd.ChildNodes.Count == 1) && (oOrgItemsNd.ChildNodes[0].Attributes[0].InnerText == string.Empty))
                    {
                        oOrgItemNd = oOrgItemsNd.ChildNodes[0];
                        bAddItem = false;
                    }
                    else
                    {
                        oOrgItemNd = oOrgItemsNd.ChildNodes[0].CloneNode(true);
                        bAddItem = true;
                    }

                    SetAttribute(oOrgItemNd, "ReceivedDt", sStrReceivedDt);
                    SetAttribute(oOrgItemNd, "FileName", sStrFileName);
                    SetAttribute(oOrgItemNd, "CLID", sStrCLID);
                    SetAttribute(oOrgItemNd, "BunID", sStrBunID);
                    SetAttribute(oOrgItemNd, "BusinessDt", sStrBunBusDt);
                    SetAttribute(oOrgItemNd, "CollectionType", sStrBunCollTypeInd);
                    SetAttribute(oOrgItemNd, "SeqNum", sStrItemSeqNum);

                    if (bAddItem)
                    {
                        oOrgItemsNd.AppendChild(oOrgItemNd);
                    }
                }

                oQryResult.Close();
            }
        }

        /// <summary>
        /// Sets the value of an attribute of an XmlNode
        /// </summary>
        /// <param name="oNd"></param>
        /// <param name="strName"></param>
        /// <param name="strValue"></param>
        private void SetAttribute(XmlNode oNd, string strName, string strValue)
        {
            // Writes only attributes that already exist on the node. A null node, or a name the
            // template never declared, leaves the document unchanged.
            if ((oNd != null) && (oNd.Attributes[strName] != null))
            {
                oNd.Attributes[strName].InnerText = strValue;
            }
        }
        #endregion
        /// <summary>
        /// Walks the list backwards, so the 28 addenda after a 25 are seen before the 25 itself.
        /// The 28 found first in this walk whose routing number equals MatchRoutingNum is the last
        /// such 28 in file order. Its sequence number and endorsement date are copied to the 25,
        /// and X9Settings.GetChannelIDWithSequenceNum picks the item's channel from that sequence
        /// number. The saved values are cleared at each 25, 20 and 10.
        /// </summary>
        private void UpdateItemChannelsAnd25Match()
        {
            try {
                int nCL = 0;
                int nBun = 0;
                int nItem = 0;
                string sInternalSeqNum = null;
                string sInternalBankDt = null;

                for (int i = this.m_arRecList.Count - 1; i >= 0; i--)
                {
                    BaseRecord b = m_arRecList[i];
                    switch (b.Type)
                    {
                        case X937RecordType.X937Record10:
                            nCL++;
                            nBun = 0;
                            nItem = 0;
                            sInternalSeqNum = null;
                            sInternalBankDt = null;
                            break;
                        case X937RecordType.X937Record20:
                            nBun++;
                            nItem = 0;
                            sInternalSeqNum = null;
                            sInternalBankDt = null;
                            break;
                        case X937RecordType.X937Record25:
                            nItem++;
                            X937Record25 rec25 = (X937Record25)b;
                            // This backward numbering is replaced later when AddPickListRefs
                            // numbers the items in forward order.
                            rec25.PickListRef = X9Suspect.GetPickListRef(nCL, nBun, nItem).ToString();
                            rec25.SequenceNum28 = sInternalSeqNum;
                            rec25.BankDate28 = sInternalBankDt;
                            rec25.ItemChannelID = X9Settings.GetChannelIDWithSequenceNum(sInternalSeqNum);
                            sInternalSeqNum = null;
                            sInternalBankDt = null;
                            break;
                        case X937RecordType.X937Record28:
                            nItem++;
                            X937Record28 rec28 = (X937Record28)b;
                            // Once a matching 28 is found, the remaining 28s of the same item
                            // cannot replace it.
                            if (sInternalSeqNum == null)
                            {
                                if (rec28.EndorsingBankRoutingNumber == X9Settings.MatchRoutingNum)
                                {
                                    sInternalSeqNum = rec28.EndorsingBankItemSequenceNumber;
                                    sInternalBankDt =  rec28.EndorsingBankEndorsementDateYYYYMMDD;

                                }
                            }
                            
                            break;
                    }
                }

            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Error collecting front image information, {0}.", ex.Message));
            }

        }

        /// <summary>
        /// Counts 25 and 31 records in the current list, for comparison with the stored item counts
        /// after a save.
        /// </summary>
        private void CountItems(out long n25s, out long n31s)
        {
            n25s = 0;
            n31s = 0;
            try
            {
                for (int i = 0; i < this.m_arRecList.Count; i++)
                {
                    switch (m_arRecList[i].Type)
                    {
                        case X937RecordType.X937Record25:
                            n25s++;
                            break;
                        case X937RecordType.X937Record31:
                            n31s++;
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Error collecting front image information, {0}.", ex.Message));
            }
        }

        /// <summary>
        /// Holds the database ids of the most recently saved header and item records, and the
        /// records themselves, while records are saved in file order. SetForeignKeyInfo reads and
        /// updates it for each record. Every background image batch gets its own copy.
        /// </summary>
        public class ForeignKeyContext
        {
            /// <summary>
            /// -1 means "none saved yet". SetForeignKeyInfo and the 50 record rules test for this
            /// value.
            /// </summary>
            public long n01ID = -1;
            public long n10ID = -1;
            public long n20ID = -1;
            public long n25ID = -1;
            public long n31ID = -1;
            public long n61ID = -1;
            public long n50ID = -1;
            public int nUserID = -1;
            public BaseRecord oFileHdr;
            public BaseRecord oCLHdr;
            public BaseRecord oBunHdr;
            public BaseRecord oItem;
            public X937RecordType eLastRecordType;
            public string VendorIdentifier { get; set; }
            public int ChannelID { get; set; }
            public long FileRef { get; set; }

            public string DBConnection
            {
                get
                {
                    return Conn.ConnectionString;
                }
                set
                { 
                    Conn.ConnectionString = value;
                }
            }
            public ConnectionInfo Conn { get; set; }

            public ForeignKeyContext()
            {
                Conn = new ConnectionInfo();
            }
            /// <summary>
            /// The copy gets a new ConnectionInfo and its own record copies made through
            /// RecordFactory, so changes made by the main loop after queuing do not reach the
            /// batch.
            /// </summary>
            public ForeignKeyContext(ForeignKeyContext from)
            {
                Conn = new ConnectionInfo();
                this.n01ID = from.n01ID;
                this.n10ID = from.n10ID;
                this.n20ID = from.n20ID;
                this.n25ID = from.n25ID;
                this.n31ID = from.n31ID;
                this.n61ID = from.n61ID;
                this.n50ID = from.n50ID;
                this.nUserID = from.nUserID;
                this.oFileHdr = RecordFactory.CopyRecord(from.oFileHdr);
                this.oCLHdr = RecordFactory.CopyRecord(from.oCLHdr);
                this.oBunHdr = RecordFactory.CopyRecord(from.oBunHdr);
                this.oItem = RecordFactory.CopyRecord(from.oItem);
                this.eLastRecordType = from.eLastRecordType;
                this.VendorIdentifier = from.VendorIdentifier;
                this.ChannelID = from.ChannelID;
                this.FileRef = from.FileRef;
                // The connection string is copied after the new ConnectionInfo exists, because
                // DBConnection writes through Conn.
                this.DBConnection = from.DBConnection;
            }
        }

        public class RawData
        {
            public byte[] buf;
            public int len;
        }

        /// <summary>
        /// Points each record at its parent's database id using the ids saved so far. It also
        /// updates the context's current header and item records and the last record type. Record
        /// types not listed keep their parent fields and only get the connection string.
        /// </summary>
        internal static void SetForeignKeyInfo(BaseRecord oRec, ForeignKeyContext fk)
        {
            oRec.DBConnectionString = fk.DBConnection;
            fk.eLastRecordType = oRec.Type;
            switch (oRec.Type)
            {
                default:
                    return;
                case X937RecordType.X937Record01:
                    fk.oFileHdr = oRec;
                    X937Record01 r01 = (X937Record01)oRec;
                    r01.VendorIdentifier = fk.VendorIdentifier;
                    r01.ChannelID = fk.ChannelID;
                    r01.FileRef = fk.FileRef.ToString();
                    return;
                case X937RecordType.X937Record10:
                    fk.oCLHdr = oRec;
                    oRec.ForeignKeyID = fk.n01ID;
                    return;
                case X937RecordType.X937Record20:
                    fk.oBunHdr = oRec;
                    oRec.ForeignKeyID = fk.n10ID;
                    return;
                case X937RecordType.X937Record25:
                    // A 25 becomes the current item and clears the return and 61 ids, so later 50,
                    // 52 and 68 records link only to this forward item.
                    fk.oItem = oRec;
                    fk.n31ID = -1;
                    fk.n61ID = -1;
                    oRec.ForeignKeyID = fk.n20ID;
                    return;
                case X937RecordType.X937Record26:
                    oRec.ForeignKeyID = fk.n25ID;
                    return;
                case X937RecordType.X937Record27:
                    oRec.ForeignKeyID = fk.n25ID;
                    return;
                case X937RecordType.X937Record28:
                    oRec.ForeignKeyID = fk.n25ID;
                    return;
                case X937RecordType.X937Record31:
                    // A 31 clears the forward and 61 ids, so its image records get only the return
                    // item link.
                    fk.oItem = oRec;
                    fk.n25ID = -1;
                    fk.n61ID = -1;
                    oRec.ForeignKeyID = fk.n20ID;
                    return;
                case X937RecordType.X937Record61:
                    // A 61 links to both its bundle and its cash letter, and clears the forward
                    // and return item ids.
                    fk.oItem = oRec;
                    fk.n25ID = -1;
                    fk.n31ID = -1;
                    oRec.ForeignKeyID = fk.n20ID;
                    oRec.ForeignKeyID2 = fk.n10ID;
                    return;
                case X937RecordType.X937Record32:
                    oRec.ForeignKeyID = fk.n31ID;
                    return;
                case X937RecordType.X937Record33:
                    oRec.ForeignKeyID = fk.n31ID;
                    return;
                case X937RecordType.X937Record34:
                    oRec.ForeignKeyID = fk.n31ID;
                    return;
                case X937RecordType.X937Record35:
                    oRec.ForeignKeyID = fk.n31ID;
                    return;
                case X937RecordType.X937Record40:
                    oRec.ForeignKeyID = fk.n10ID;
                    return;
                case X937RecordType.X937Record41:
                    oRec.ForeignKeyID = fk.n10ID;
                    return;
                case X937RecordType.X937Record50:
                    // A 50 fills one parent field for each item id still set. After a single 25,
                    // 31 or 61, only one of the three fields is filled.
                    if (fk.n25ID != -1)
                    {
                        oRec.ForeignKeyID = fk.n25ID;
                    }
                    if (fk.n31ID != -1)
                    {
                        oRec.ForeignKeyID2 = fk.n31ID;
                    }

                    if(fk.n61ID != -1)
                    {
                        oRec.ForeignKeyID3 = fk.n61ID;
                    }
                    return;
                case X937RecordType.X937Record52:
                    oRec.ForeignKeyID = fk.n50ID;
                    return;
                case X937RecordType.X937Record54:
                    oRec.ForeignKeyID = fk.n50ID;
                    return;
                case X937RecordType.X937Record68:
                    // A 68 gets both the forward and return item ids. One of them is -1 when the
                    // other item type came last.
                    oRec.ForeignKeyID = fk.n25ID;
                    oRec.ForeignKeyID2 = fk.n31ID;
                    return;
                case X937RecordType.X937Record70:
                    oRec.ForeignKeyID = fk.n20ID;
                    return;
                case X937RecordType.X937Record75:
                    oRec.ForeignKeyID = fk.n20ID;
                    return;
                case X937RecordType.X937Record85:
                    oRec.ForeignKeyID = fk.n20ID;
                    return;
                case X937RecordType.X937Record90:
                    oRec.ForeignKeyID = fk.n10ID;
                    return;
                case X937RecordType.X937Record99:
                    oRec.ForeignKeyID = fk.n01ID;
                    return;
                case X937RecordType.X937Record66:
                    return;
            }
        }
        /// <summary>
        /// Deals with a 52 image whose save reported database error code 90. The save counts as
        /// good, the image hash and side are added to the duplicate list, and the owning 25 is
        /// marked as an image duplicate in memory and in the database. The duplicate count rises
        /// only the first time an item is marked.
        /// </summary>
        public static void HandleDuplicateImages(BaseRecord oRec, ForeignKeyContext fk, BaseRecord prevRec, ref List<string> arDuplicateImages, ref int nDuplicates, ref bool bGoodSave)
        {
            if ((oRec.Type == X937RecordType.X937Record52) && (oRec.DBErrorCode == 90))
            {
                bGoodSave = true;
                oRec.ErrorMessage = "";

                string s52Hash = oRec.Field(6).Trim();
                string sImgType = "Front";
                // Field 10 of the preceding record set to "1" labels the image "Rear". Every other
                // value keeps "Front".
                if (prevRec.Field(10) == "1")
                    sImgType = "Rear";

                arDuplicateImages.Add(s52Hash + " - " + sImgType);
                //
                // We need to update the flag on the parent item since the item
                // is the only thing that knows that it is a duplicate now
                //
                if (fk.n25ID > 0)
                {

                    // Update the parent forward item record 
                    X937Record25 rec25 = (X937Record25)fk.oItem;
                    // fk.oItem is cast to a 25 here. This holds because a 31 or 61 clears n25ID to
                    // -1, so a positive n25ID means the current item is a 25.
                    rec25.IsImageDuplicate = true;
                    if(rec25.IngestedAsDuplicate != "1") { // we do not wan to overshoot (2plus)
                        nDuplicates++;
                        rec25.IngestedAsDuplicate = "1";
                    }
                        
                    
                    // The stored forward item is updated through X9Item using the settings
                    // connection string, and gets no review reservation.
                    X9Item oItem = new X9Item(X9Settings.ConnectionString, EItemType.ForwardItem, fk.n25ID);

                    ItemUpdateInfo uInfo = new ItemUpdateInfo();
                    uInfo.Reservation = EReservation.NoRequirement;
                    uInfo.IsImageDuplicate = true;
                    oItem.Update(uInfo);
                }
            }
        }

        #region Shared function

        /// <summary>
        /// Opens the file only if it exists, so a missing file returns null instead of throwing.
        /// The stream is closed after the read and before any exception is thrown again.
        /// </summary>
        public static byte[] GetVariableLengthDataFromFile(string strFileName, int nIndexInFile, int nLengthToRead)
        {
            byte[] arData = null;
            FileStream oStream = null;

            try
            {
                if (File.Exists(strFileName))
                {
                    oStream = new FileStream(strFileName, FileMode.Open);

                    arData = GetVariableLengthDataFromFile(oStream, nIndexInFile, nLengthToRead);
                    oStream.Close();
                }
            }
            catch (Exception oEx)
            {
                if (oStream != null)
                {
                    oStream.Close();
                }

                throw oEx;
            }

            return arData;
        }

        /// <summary>
        /// Seeks to the given offset and reads up to the given length into a new buffer. If nothing
        /// is read, for example at the end of the stream, it returns null. A short read returns the
        /// full-size buffer with zeros after the bytes that were read.
        /// </summary>
        public static byte[] GetVariableLengthDataFromFile(FileStream oStream, int nIndexInFile, int nLengthToRead)
        {
            byte[] arData = new byte[nLengthToRead];

            try
            {
                oStream.Position = nIndexInFile;

                int nNumBytesRead = oStream.Read(arData, 0, nLengthToRead);

                if (0 == nNumBytesRead)
                {
                    arData = null;
                }
            }
            catch (Exception oEx)
            {
                throw oEx;
            }

            return arData;
        }

        /// <summary>
        /// Opens the file for shared reading, seeks to the image offset and reads once into a
        /// buffer of the requested size. The buffer is returned even if fewer bytes were available.
        /// </summary>
        public static byte[] GetImageFromFile(string filename, long imageDataIndex, int imageDataLength)
        {
            byte[] data = new byte[imageDataLength];
            
            using (FileStream reader = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read, 8, FileOptions.SequentialScan)) {
                   reader.Position = imageDataIndex;
                   reader.Read(data, 0, imageDataLength);
            }

            return data;
        }

        #endregion

        #region Generation: Rebalancing of  X9.37 Files On The Fly

        /// <summary>
        /// Walks backwards, counting the 26, 27 and 28 records that follow each 25, and the 32 to
        /// 35 records that follow each 31. Each count is written onto its item when the walk
        /// reaches it, then reset. For example, 25, 26, 28, 28 sets the 25's addendum count to "3".
        /// </summary>
        internal static void RecountAddendumRecords(List<BaseRecord> arRecList)
        {
           X937RecordType e = X937RecordType.X937Record01;
            try
            {
                int nAddCount = 0;
                int nCatAddCount = 0;

                for (int i = arRecList.Count - 1; i >= 0; i--)
                {
                    BaseRecord oRec = arRecList[i];

                    if (oRec != null)
                    {
                        e = oRec.Type;
                        switch (oRec.Type)
                        {
                            default:
                                break;
                            case X937RecordType.X937Record26:

                            case X937RecordType.X937Record27:

                            case X937RecordType.X937Record28:

                                nAddCount++;
                                break;
                            case X937RecordType.X937Record25:

                                ((X937Record25)oRec).CheckDetailRecordAddendumCount = nAddCount.ToString();
                                nAddCount = 0;
                                break;
                            case X937RecordType.X937Record32:

                            case X937RecordType.X937Record33:

                            case X937RecordType.X937Record34:

                            case X937RecordType.X937Record35:

                                nCatAddCount++;
                                break;
                            case X937RecordType.X937Record31:

                                ((X937Record31)oRec).ReturnRecordAddendumCount = nCatAddCount.ToString();
                                nCatAddCount = 0;
                                break;
                        }
                    }
                }
            }
            catch (Exception oEx)
            {
                throw new Exception(string.Format("RecountAddendumRecords Record:{0} {1}", e, oEx.ToString()));
            }
        }

        /// <summary>
        /// Counts the records of one given type. Every entry is dereferenced, so the list must not
        /// contain nulls.
        /// </summary>
        internal static int CountRecords(List<BaseRecord> arRecList, X937RecordType recType)
        {
            int rec31count = 0;
            for (int i = 0; i < arRecList.Count; i++)
            {
                if (arRecList[i].Type == recType)
                    rec31count++;
            }
            return rec31count;
        }

        /// <summary>
        /// Rewrites the counts and totals on every 70, 90 and 99 record from the records before it.
        /// Each control record takes the running totals since the previous control record of its
        /// level, and then resets them. For example, a bundle with two 25s of amounts 100 and 250,
        /// where only the first has MICR valid indicator "1", gets item count "2", total "350" and
        /// MICR valid total "100". Null entries are skipped but still counted in the 99's record
        /// total.
        /// </summary>
        internal static void RecalcControlRecords(List<BaseRecord> arRecList)
        {
            X937RecordType e = X937RecordType.X937Record01;
            try
            {
                int cntRecordsInFile = arRecList.Count;
                int cntItemsInFile = 0;
                double fileTotalAmount = 0;

                int cntCashLettersInFile = 0;
                int cntItemsInCashLetter = 0;
                int cntImagesInCashLetter = 0;
                double cashLetterTotalAmount = 0;
                int cntBundlesInCashLetter = 0;
                int cntItemsInBundle = 0;
                int cntImagesInBundle = 0;
                double bundleTotalAmount = 0;
                double bundleTotalAmountExclusive = 0;

                foreach (BaseRecord oRec in arRecList)
                {
                    if (oRec != null)
                    {
                        e = oRec.Type;
                        switch (oRec.Type)
                        {
                            case X937RecordType.X937Record26:

                            case X937RecordType.X937Record27:

                            case X937RecordType.X937Record28:

                            case X937RecordType.X937Record75:

                            case X937RecordType.X937Record85:

                                // Forward addenda and 75 and 85 records skip the switch but still
                                // count in the file's record total, which is taken from the list
                                // size.
                                continue;
                            case X937RecordType.X937Record10:
                                cntCashLettersInFile++;
                                break;
                            case X937RecordType.X937Record20:
                                cntBundlesInCashLetter++;
                                break;
                            case X937RecordType.X937Record25:
                                cntItemsInBundle++;
                                cntItemsInCashLetter++;
                                cntItemsInFile++;
                                X937Record25 o25 = (X937Record25)oRec;
                                bundleTotalAmount += StringEx.ToDouble(o25.ItemAmount);
                                cashLetterTotalAmount += StringEx.ToDouble(o25.ItemAmount);
                                fileTotalAmount += StringEx.ToDouble(o25.ItemAmount);
                                // Only 25 items with MICR valid indicator "1" add to the bundle's
                                // MICR valid total. Return items add to the general totals only.
                                if (o25.MICRValidIndicator == "1")
                                {
                                    bundleTotalAmountExclusive += StringEx.ToDouble(o25.ItemAmount);
                                }
                                break;
                            case X937RecordType.X937Record31:
                                cntItemsInBundle++;
                                cntItemsInCashLetter++;
                                cntItemsInFile++;
                                X937Record31 o31 = (X937Record31)oRec;
                                bundleTotalAmount += StringEx.ToDouble(o31.ItemAmount);
                                cashLetterTotalAmount += StringEx.ToDouble(o31.ItemAmount);
                                fileTotalAmount += StringEx.ToDouble(o31.ItemAmount);
                                break;
                            case X937RecordType.X937Record52:
                                // Images are counted by 52 records, so each stored image data
                                // record counts once for its bundle and cash letter. The file
                                // control record has no image count.
                                cntImagesInBundle++;
                                cntImagesInCashLetter++;
                                break;
                            case X937RecordType.X937Record70:
                                X937Record70 r70 = (X937Record70)oRec;
                                r70.ItemsWithinBundleCount = cntItemsInBundle.ToString();
                                r70.MICRValidTotalAmount = bundleTotalAmountExclusive.ToString();
                                r70.BundleTotalAmount = bundleTotalAmount.ToString();
                                r70.ImagesWithinBundleCount = cntImagesInBundle.ToString();
                                cntItemsInBundle = 0;
                                cntImagesInBundle = 0;
                                bundleTotalAmount = 0;
                                bundleTotalAmountExclusive = 0;
                                break;
                            case X937RecordType.X937Record90:
                                X937Record90 r90 = (X937Record90)oRec;
                                r90.ItemsWithinCashLetterCount = cntItemsInCashLetter.ToString();
                                r90.CashLetterTotalAmount = cashLetterTotalAmount.ToString();
                                r90.ImagesWithinCashLetterCount = cntImagesInCashLetter.ToString();
                                r90.BundleCount = cntBundlesInCashLetter.ToString();
                                cntBundlesInCashLetter = 0;
                                cntItemsInCashLetter = 0;
                                cntImagesInCashLetter = 0;
                                cashLetterTotalAmount = 0;
                                break;
                            case X937RecordType.X937Record99:
                                X937Record99 r = (X937Record99)oRec;
                                r.TotalItemCount = cntItemsInFile.ToString();
                                // TotalRecordCount is the whole list's length, including the 01
                                // and 99, whatever the other counts are.
                                r.TotalRecordCount = cntRecordsInFile.ToString();
                                r.FileTotalAmount = fileTotalAmount.ToString();
                                r.CashLetterCount = cntCashLettersInFile.ToString();
                                cntCashLettersInFile = 0;
                                cntItemsInFile = 0;
                                fileTotalAmount = 0;
                                break;
                        }
                    }
                }
            }
            catch (Exception oEx)
            {
                throw new Exception(string.Format("Record:{0} {1}", e, oEx.ToString()));
            }
        }
        #endregion
        
        /// <summary>
        /// Walks forward and copies each 52's image offset and length onto the front or rear fields
        /// of the item that owns it (25, 31 or 61). It also sets the 52's front flag and ReturnRef.
        /// Each new item clears the other two item positions, so each 52 updates only the current
        /// item.
        /// </summary>
        private void TagImages(LoadOptions o)
        {
            try
            {
                bool frontImage = true;
                int prevID = -1;
                int currentID = -1;
                int itemID = -1;

                long? prevCheckDetailID = null; // a ReturnRef

                for (int i = 0; i < this.m_arRecList.Count; i++)
                {
                    BaseRecord oRec = m_arRecList[i];
                    switch (oRec.Type)
                    {
                        case X937RecordType.X937Record54:
                            continue;

                        case X937RecordType.X937Record25:
                            prevID = i;
                            currentID = -1;
                            itemID = -1;
                            break;
                        case X937RecordType.X937Record31:
                            currentID = i;
                            prevID = -1;
                            itemID = -1;
                            X937Record31 r31 = (X937Record31)oRec;
                            prevCheckDetailID = r31.ReturnRef;
                            break;
                        case X937RecordType.X937Record61:
                            itemID = i;
                            currentID = -1;
                            prevID = -1;
                            break;
                        case X937RecordType.X937Record50:
                            // The view side on the most recent 50 decides front or rear. A 52
                            // without a 50 before it counts as front, because the flag is reset to
                            // true after each 52.
                            frontImage = ((X937Record50)(oRec)).ViewSideIndicator == "0";
                            break;
                        case X937RecordType.X937Record52:
                            X937Record52 r52 = (X937Record52)(oRec);
                            r52.IsFrontImage = frontImage;
                            // The return item's ReturnRef goes only to the first 52 after a 31,
                            // because it is cleared after each 52. For example, a 31 with a front
                            // and a rear image passes ReturnRef to the front one only.
                            r52.ReturnRef = prevCheckDetailID;

                            if (currentID != -1)
                            {
                                X937Record31 r = (X937Record31)m_arRecList[currentID];

                                if (frontImage)
                                {
                                    r.FrontImageDataIndex = r52.ImageDataIndex;
                                    r.FrontImageDataLength = r52.ImageDataLength;
                                }
                                else
                                {
                                    r.RearImageDataIndex = r52.ImageDataIndex;
                                    r.RearImageDataLength = r52.ImageDataLength;
                                }
                            }
                            if (itemID != -1)
                            {
                                X937Record61 r = (X937Record61)m_arRecList[itemID];

                                if (frontImage)
                                {
                                    r.FrontImageDataIndex = r52.ImageDataIndex;
                                    r.FrontImageDataLength = r52.ImageDataLength;
                                }
                                else
                                {
                                    r.RearImageDataIndex = r52.ImageDataIndex;
                                    r.RearImageDataLength = r52.ImageDataLength;
                                }
                            }
                            if (prevID != -1)
                            {
                                X937Record25 r = (X937Record25)m_arRecList[prevID];

                                if (frontImage)
                                {
                                    r.FrontImageDataIndex = r52.ImageDataIndex;
                                    r.FrontImageDataLength = r52.ImageDataLength;
                                }
                                else
                                {
                                    r.RearImageDataIndex = r52.ImageDataIndex;
                                    r.RearImageDataLength = r52.ImageDataLength;
                                }
                            }
                            frontImage = true;
                            prevCheckDetailID = null;
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Error collecting front image information, {0}.", ex.Message));
            }
        }
        /// <summary>
        /// Walks forward, numbering cash letters, bundles within each cash letter and items within
        /// each bundle. For each 25, 31 and 61, the pick list ref is built from those three numbers
        /// by X9Suspect.GetPickListRef. It also returns how many 25 and 31 records it found, which
        /// SaveX937File uses as progress totals.
        /// </summary>
        private void AddPickListRefs(out int num25s, out int num31s)
        {
            try
            {
                int icl = 0;
                int ibun = 0;
                int iitem = 0;
                num25s = 0;
                num31s = 0;

                for (int i = 0; i < this.m_arRecList.Count; i++)
                {
                    BaseRecord oRec = m_arRecList[i];
                    switch (oRec.Type)
                    {
                        case X937RecordType.X937Record26:

                            continue;
                        case X937RecordType.X937Record27:

                            continue;
                        case X937RecordType.X937Record28:

                            continue;
                        case X937RecordType.X937Record10:
                            icl++;
                            ibun = 0;
                            iitem = 0;
                            continue;
                        case X937RecordType.X937Record20:
                            ibun++;
                            iitem = 0;
                            continue;
                        case X937RecordType.X937Record61:
                            // 25, 31 and 61 records share one item counter per bundle. For
                            // example, a bundle holding a 25 then a 31 gives them item numbers 1
                            // and 2.
                            iitem++;
                            ((X937Record61)(oRec)).PickListRef = X9Suspect.GetPickListRef(icl, ibun, iitem).ToString();
                            continue;
                        case X937RecordType.X937Record31:
                            iitem++;
                            num31s++;
                            ((X937Record31)(oRec)).PickListRef = X9Suspect.GetPickListRef(icl, ibun, iitem).ToString();
                            continue;
                        case X937RecordType.X937Record25:
                            iitem++;
                            num25s++;
                            ((X937Record25)(oRec)).PickListRef = X9Suspect.GetPickListRef(icl, ibun, iitem).ToString();
                            continue;
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Error collecting front image information, {0}.", ex.Message));
            }
        }
        /// <summary>
        /// Runs only in vendor or return-deposit mode. It walks backwards, so a return item's 32,
        /// 35 and 52 records are seen before the 31 they follow. Values gathered from them are
        /// posted onto that 31 and then cleared. A 31 also gets a vendor, and Complete match type,
        /// when a 32's deposit account matches a configured vendor's account. It is marked Second
        /// when two or more counted 32 or 35 addenda are found.
        /// </summary>
        private void GatherMatchingInfo(LoadOptions o)
        {
            try
            {
                // There is no need to for other modes of processing to gather this information
                // and doing so on forward file imports may result in matching for forward files and reverse files.
                if (!o.VendorMode && !o.ReturnDepositMode) { return; }

                // Object states
                string accountNum32 = null;
                string bankDate35 = null;
                string sequenceNum35 = null;
                string routingNum35 = null;
                string bankDate32 = null;
                string sequenceNum32 = null;
                string routingNum32 = null;
                string vendorID = null;
                string imgHash = null;
                int num32Addenda = 0;
                int num35Addenda = 0;
                string firstBankDate32 = null;
                string firstSequenceNum32 = null;
                string firstBankDate35 = null;
                string firstSequenceNum35 = null;

                for (int i = this.m_arRecList.Count - 1; i >= 0; i--)
                {
                    BaseRecord oRec = m_arRecList[i];
                    switch (oRec.Type)
                    {
                        case X937RecordType.X937Record33:
                            continue;
                        case X937RecordType.X937Record34:
                            continue;

                        case X937RecordType.X937Record31:
                            //
                            // Postback values to the originating record
                            //
                            var r31 = (X937Record31)oRec;
                            r31.AccountNum32 = accountNum32;
                            r31.BankDate32 = bankDate32;
                            r31.SequenceNum32 = sequenceNum32;
                            r31.RoutingNum32 = routingNum32;
                            r31.BankDate35 = bankDate35;
                            r31.SequenceNum35 = sequenceNum35;
                            r31.RoutingNum35 = routingNum35;
                            r31.ImageDataHash52 = imgHash;
                            r31.FirstBankDate32 = firstBankDate32;
                            r31.FirstSequenceNum32 = firstSequenceNum32;
                            r31.FirstBankDate35 = firstBankDate35;
                            r31.FirstSequenceNum35 = firstSequenceNum35;
                            // Assign vendor
                            if (!string.IsNullOrEmpty(vendorID))
                            {
                                r31.MatchType = EMatchType.Complete;
                                r31.VendorIdentifier = vendorID;
                            }
                            // Assign second
                            r31.ReturnStatus = EReturnClearingStatus.Unknown;
                            if ((num32Addenda >= 2) || (num35Addenda >= 2))
                            {
                                r31.ReturnStatus = EReturnClearingStatus.Second;
                            }
                            //
                            // Reset the states
                            //
                            accountNum32 = null;
                            bankDate35 = null;
                            sequenceNum35 = null;
                            routingNum35 = null;
                            bankDate32 = null;
                            sequenceNum32 = null;
                            routingNum32 = null;
                            vendorID = null;
                            imgHash = null;
                            num32Addenda = 0;
                            num35Addenda = 0;
                            firstBankDate32 = null;
                            firstSequenceNum32 = null;
                            firstBankDate35 = null;
                            firstSequenceNum35 = null;

                            break;

                        // A matching vendor account from any of the item's 32s sets vendorID. A
                        // later match in the walk, which is earlier in the file, replaces an
                        // earlier one.
                        case X937RecordType.X937Record32:
                            X937Record32 r32 = (X937Record32)oRec;
                            r32.FixDates();

                            foreach (Vendor vendor in X9Settings.Vendors)
                            {
                                if (vendor.Account.Trim() == r32.BOFDDepositAccountNumber.Trim())
                                {
                                    vendorID = vendor.ID;
                                    break;
                                }
                            }

                            // Of the item's 32s whose routing number equals the endorsing routing
                            // number, the one found first in this walk is kept, which is the last
                            // in file order. For example, with matching 32s A then B in the file,
                            // B's sequence number is kept.
                            if (routingNum32 == null)
                            {
                                if (o.ReturnDepositMode || o.VendorMode)
                                {
                                    //
                                    // This presumes that 32 addendums always precede the depositing routing number addendum
                                    //
                                    if (r32.BOFDRoutingNumber == o.EndorsingBankRoutingNum)
                                    {
                                        sequenceNum32 = r32.BOFDItemSequenceNumber;
                                        bankDate32 = r32.BOFDBusinessDate;
                                        routingNum32 = r32.BOFDRoutingNumber;
                                    }
                                }
                            }

                            // Get 1st type 32 info
                            if (o.ReturnDepositMode && r32.BOFDRoutingNumber == o.EndorsingBankRoutingNum)
                            {
                                firstBankDate32 = r32.BOFDBusinessDate;
                                firstSequenceNum32 = r32.BOFDItemSequenceNumber;
                                num32Addenda++;
                            }

                            continue;

                        case X937RecordType.X937Record35:
                            {
                                X937Record35 r35 = (X937Record35)oRec;
                                if (r35.EndorsingBankRoutingNumber != o.EndorsingBankRoutingNum)
                                    continue; // skip its only a 32. Can't estimate seq number for reject records

                                r35.FixDates();
                                string dbd = bankDate35;
                                string date = r35.EndorsingBankEndorsementDate.ToString("yyyyMMdd");
                                // As with 32s, the 35 seen first in the walk sets the main values.
                                // firstBankDate35 and firstSequenceNum35 end up holding the first
                                // match in file order.
                                if (routingNum35 == null)
                                {
                                    sequenceNum35 = r35.EndorsingBankItemSequenceNumber;
                                    bankDate35 = date;
                                    routingNum35 = r35.EndorsingBankRoutingNumber;
                                }
                                // The count rises for the first matching 35, and for each later
                                // one whose date differs from the date saved first. For example,
                                // dates D1 and D2 count 2 and mark the item Second, while D1 and
                                // D1 count only 1.
                                if (dbd == null || dbd != date)
                                    num35Addenda++; // Add one for second returns.

                                firstBankDate35 = date;
                                firstSequenceNum35 = r35.EndorsingBankItemSequenceNumber;
                                continue;
                            }

                        case X937RecordType.X937Record52:
                            X937Record52 r52 = (X937Record52)oRec;
                            // The front image hash of a return item is taken from its 52 records,
                            // so the 31 carries it for matching.
                            if (r52.IsFrontImage)
                                imgHash = r52.ImageDataHash;
                            continue;

                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Error collecting first addendum info for return item information, {0}.", ex.Message));
            }
        }

        /// <summary>
        /// When auto-insert is on, adds one internal 28 after the last addendum of every forward
        /// item, numbered one past the item's existing 28s and dated with the cash letter business
        /// date. The 25's addendum count is updated to cover its 26, 27 and 28 records plus the new
        /// one. For example, 25, 26, 28, 50 becomes 25, 26, 28, new 28 (number 2), 50, and the 25's
        /// count becomes "3".
        /// </summary>
        private void Add28sToRecords(LoadOptions o) 
        {
            try
            {
                if (!o.AutoInsert28Records) return;
                int nAddendum = 0;
                int nAddendumForOverloadedSequenceNumber = 0;
                int current25Index = -1;
                // Until a 10 record is seen, new 28s are dated with the current time. Each 10
                // replaces this with its converted business date.
                DateTime cashLetterGenerationTime = DateTime.Now;
                for (int i = 0; i < this.m_arRecList.Count; i++)
                {
                    BaseRecord r = m_arRecList[i];
                    BaseRecord rNext = null;
                    if (i < this.m_arRecList.Count - 1)
                        rNext = m_arRecList[i + 1];
                    switch (r.Type)
                    {
                        case X937RecordType.X937Record10:
                            cashLetterGenerationTime = X9SQLField.ToDateTime(((X937Record10)r).CashLetterBusinessDate);
                            break;
                        case X937RecordType.X937Record25:
                            current25Index = i;
                            nAddendum = 0;
                            nAddendumForOverloadedSequenceNumber = 0;
                            break;
                        case X937RecordType.X937Record28:
                            nAddendum++;
                            nAddendumForOverloadedSequenceNumber++;
                            break;
                        case X937RecordType.X937Record26:
                        case X937RecordType.X937Record27:
                            nAddendumForOverloadedSequenceNumber++;
                            break;
                    }
                    // An item run ends where an item-type record is followed by a record that is
                    // not one. The new 28 goes right after that record.
                    if (IsItemRecordType(r.Type) && !IsItemRecordType(rNext.Type))
                    {
                        nAddendum++;
                        nAddendumForOverloadedSequenceNumber++;
                        X937Record28 r28 = CreateRecord28(o, nAddendum, cashLetterGenerationTime);
                        m_arRecList.Insert(i + 1, r28);
                        // The 25 comes before the insertion point, so its stored index is still
                        // valid after the insert.
                        if (current25Index == -1 || current25Index >= m_arRecList.Count)
                            throw new Exception("Unable to update addendum count in item 25 record.");
                        ((X937Record25)m_arRecList[current25Index]).CheckDetailRecordAddendumCount = nAddendumForOverloadedSequenceNumber.ToString();
                        nAddendumForOverloadedSequenceNumber = 0;
                        // The index moves past the inserted 28, so the new record is not counted
                        // or handled as part of the item.
                        i++; // jump over the record just inserted.
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Error occurred while inserting 28 records, {0}.", ex.Message));
            }
        }

        /// <summary>
        /// Forward items and their addenda (25, 26, 27 and 28) count as item records when
        /// Add28sToRecords looks for the end of an item.
        /// </summary>
        private bool IsItemRecordType(X937RecordType t)
        {
            return ((t == X937RecordType.X937Record25) || (t == X937RecordType.X937Record26) || (t == X937RecordType.X937Record27) || (t == X937RecordType.X937Record28));
        }

        /// <summary>
        /// Builds an addendum marked IsInternal, which SaveX937File uses to give it a generated
        /// sequence number. It takes the routing number from the options and the given date, sets
        /// fixed indicator values and leaves the text fields empty.
        /// </summary>
        private X937Record28 CreateRecord28(LoadOptions o, int n28s, DateTime dtCashLetter)
        {
            X937Record28 r28 = new X937Record28();
            r28.IsInternal = true;
            r28.CheckDetailAddendumCRecordNumber = n28s.ToString();
            r28.EndorsingBankRoutingNumber = o.EndorsingBankRoutingNum;
            r28.EndorsingBankEndorsementDate = dtCashLetter;
            r28.TruncationIndicator = "N";
            r28.EndorsingBankConversionIndicator = "0";
            r28.EndorsingBankCorrectionIndicator = "0";
            r28.ReturnReason = "";
            r28.UserField = "";
            r28.Reserved = "";
            return r28;
        }

        /// <summary>
        /// Determines the vendor from the file name when in vendor mode.
        /// If the file name is split by '-' or '_' and the second part is INPUT, the first part is the vendor identifier.
        /// </summary>
        /// <returns></returns>
        internal bool ProcessVendorInFileName(MelsaRia.X9SQL.Import.LoadOptions o)
        {
            // The name is uppercased before matching. For example, "abc-input-01.x9" becomes
            // "ABC-INPUT-01.X9", which matches one non-separator run followed by "-" or "_" and
            // INPUT.
            string f = Path.GetFileName(o.SourceFileName).ToUpper();
            Regex er = new Regex("^[^_-]+[_-]INPUT");
            if (o.VendorMode && er.IsMatch(f))
            {
                // A matching name must give a vendor that exists in settings. Otherwise the call
                // records MissingVendor and returns false. Names that do not match, and calls
                // outside vendor mode, return true without setting VendorIdentifier.
                this.VendorIdentifier = GetVendorIDFromFile(f);
                if (string.IsNullOrWhiteSpace(this.VendorIdentifier))
                {
                    LastOperationResult = ResultCode.MissingVendor;
                    this.ErrorMessage = string.Format("File name does not start with Vendor code followed by -INPUT (e.g. {0}-INPUT). Cannot load {1}", "xx", Path.GetFileName(o.SourceFileName));
                    return false;
                }
            }
            return true;
        }
        internal bool ProcessChannelInFileName(MelsaRia.X9SQL.Import.LoadOptions o)
        {
            string f = Path.GetFileName(o.SourceFileName).ToUpper();
            // ChannelID is replaced with the value from GetChannelIDFromFile. Values below 1
            // record MissingChannel and return false.
            ChannelID = GetChannelIDFromFile(f);
            if (ChannelID < 1)
            {
                LastOperationResult = ResultCode.MissingChannel;
                this.ErrorMessage = "File name does not contain a valid Channel identifier. Cannot load " + X9Common.DisplayFileName(o.SourceFileName);
                return false;
            }
            return true;
        }
        /// <summary>
        /// Given the Filename, this function will take the first part of the name if the name is separated into parts by '-' or '_'
        /// </summary>
        /// <param name="file">Filename in the format: VendorID_Input_Date_Time_Batch.tif</param>
        /// <returns>The VendorID prefix of the filename, or string.empty</returns>
        public static string GetVendorIDFromFile(string file)
        {
            string vendorID = "";
            try
            {
                // The name is split on both '-' and '_'. A name with fewer than two parts throws
                // on parts[1], the catch swallows it and an empty string is returned. For example,
                // "ABC_INPUT_1" gives "ABC" only when that vendor exists.
                string[] parts = file.Split(new char[] { '-', '_' });
                if (parts[1].ToUpper() == "INPUT")
                {
                    vendorID = parts[0].ToUpper();
                    if (!X9Settings.VendorExists(vendorID))
                        vendorID = "";
                }
            }
            catch (Exception)
            {
            }
            return vendorID;
        }

        /// <summary>
        /// Gets the channel identifier for the file; currently always the default channel.
        /// </summary>
        /// <param name="file">Filename</param>
        /// <returns>The channel identifier</returns>
        public static int GetChannelIDFromFile(string file)
        {
            try
            {
                // The fourth part, when present, is checked with VendorExists, but the result is
                // not used. The method returns 1 for every name.
                string[] parts = file.Split(new char[] { '-', '_' });
                if (parts.Length >= 4) {
                    X9Settings.VendorExists(parts[3].ToUpper());
                }
            }
            catch (Exception)
            {
            }
            return 1;
        }

        /// <summary>
        /// Builds a number from the count, then the current date text, then the current time text,
        /// placed in that order by the format string, and converts it with StringEx.ToLong. Calls
        /// in the same second with the same count give the same value.
        /// </summary>
        public static long CalcFileRef(int nCount)
        {
            // Calculate a unique (enough) ID per file and posting which will likely persist over multiple posting operations
            // ..as we post and these flags are set on child tables.
            string seconds, days, cnt;
            DateTime now = DateTime.Now;

            seconds = now.ToHHMMSS();
            days = now.ToYYYYMMDD();
            cnt = nCount.ToString();
            return StringEx.ToLong(string.Format("{1}{2}{0}", seconds, cnt, days));
        }

        /// <summary>
        /// Clears both lists and drops the duplicate XML, then forces a garbage collection. The
        /// instance can still be used afterwards with an empty record list.
        /// </summary>
        public void Dispose()
        {
            m_arRecList.Clear();
            m_arDuplicateImages.Clear();
            m_oDuplicateXml = null;
            System.GC.Collect();
        }
    }
}
