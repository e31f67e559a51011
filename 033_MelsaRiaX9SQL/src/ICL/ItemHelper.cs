/*
 * Rebuilds lists of X9.37 records from the database. For each item, return item or credit item row
 * returned by a stored procedure, it appends the parent record and then its child records to the
 * caller's arRecords list, so list order is always a parent, then its addenda, then its image
 * records. Each public reader finishes a row by calling GetImageRecords, which appends type 50
 * image detail records, each followed by its 52 and 54 children. Every read goes through a
 * RetryDBCommand set to 10 retries 100 ms apart. Each record is populated from its reader together
 * with the FileStream and connection string passed down.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using System.IO;

using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.X9SQL.Linq;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.ICL
{
    /// <summary>
    /// Holds no state: everything arrives through parameters, and the methods only append to the
    /// arRecords list, which the caller owns and is expected to read in the order built here.
    /// </summary>
    static class ItemHelper
    {
        #region Reading Records
        /// <summary>
        /// Per item row, appends records in the order 25, 26s, 27s, 28s, 68s (unless
        /// RemoveRecord68s is true), then 50/52/54 image records. The value -1 marks an unused ID.
        /// When both IDs are set, the bundle ID wins, and bRemoveDuplicates is sent only on the
        /// bundle path. A non-null imageFileId replaces the ImageFileID of every type 25 record
        /// read.
        /// </summary>
        public static void GetItemRecords(long nItemID, long nBundleID, List<BaseRecord> arRecords, FileStream fsX937, bool bRemoveDuplicates, bool bGetImages, bool bIncludeInternalRecords, bool RemoveRecord68s, string strDBConn, long? imageFileId = null)
        {
            SqlDataReader rdr = null;
            ConnectionInfo conn = new ConnectionInfo(strDBConn);

            // With both IDs at -1 there is no key to query by, so this throws before touching the
            // database; otherwise a bundle ID takes precedence over the item ID.
            if (nItemID == -1 && nBundleID == -1)
                throw new Exception("Need to pass in an ItemID or BundleID to the GetItemRecords() method.");

            else if (nBundleID != -1)
            {
                // The bundle path sends two parameters to _X937_25_Item_Retrieve, while the item
                // path below sends only @ItemID.
                List<SqlParameter> lstparms = new List<SqlParameter>(2);
                lstparms.Add(new SqlParameter("@BundleID", nBundleID));
                lstparms.Add(new SqlParameter("@RemoveDuplicates", bRemoveDuplicates));

                rdr = DBHelper.GetReader(conn, "_X937_25_Item_Retrieve", CommandType.StoredProcedure, lstparms);

                lstparms.Clear();
            }
            else
                rdr = DBHelper.GetSqlDataReader("_X937_25_Item_Retrieve", "@ItemID", nItemID, strDBConn);

            // A single retry wrapper is configured once and reused for the main reader and every
            // child reader in the loop.
            RetryDBCommand rdc = new RetryDBCommand();
            rdc.Log = new DBLogger();
            rdc.NumberOfRetries = 10;
            rdc.WaitBetweenRetriesMs = 100;

            // A null reader means nothing is appended and no error is raised.
            if (rdr != null)
            {
                while (rdc.Read(rdr))
                {
                    // Column 0 holds the item ID. It is reassigned per row, so in bundle mode each
                    // item's own ID keys the addendum and image lookups below rather than the -1
                    // passed in.
                    nItemID = rdr.GetInt64(0);

                     //-- Type 25 x937 Record ---
                    X937Record25 r25 = new X937Record25();
                    r25.PopulateFromDB(rdr, 1, fsX937, strDBConn);

                    if (imageFileId != null)
                    {
                        // Overwrites whatever ImageFileID the database row gave, so every item in
                        // this call points at the same image file.
                        r25.ImageFileID = (imageFileId??-1).ToString();
                    }

                    arRecords.Add(r25);

                    //-- Type 26 x937 Record(s) ---
                    SqlDataReader rdr26 = DBHelper.GetSqlDataReader("_X937_26_AddendumA_Retrieve_ByFK", "@ItemID", nItemID, strDBConn);
                    if (rdr26 != null)
                    {
                        while (rdc.Read(rdr26))
                        {
                            X937Record26 r26 = new X937Record26();
                            r26.PopulateFromDB(rdr26, 1, fsX937, strDBConn);
                            arRecords.Add(r26);
                        }
                        rdr26.Close();
                    }

                    //-- Type 27 x937 Record(s) ---
                    SqlDataReader rdr27 = DBHelper.GetSqlDataReader("_X937_27_AddendumB_Retrieve_ByFK", "@ItemID", nItemID, strDBConn);
                    if (rdr27 != null)
                    {
                        while (rdc.Read(rdr27))
                        {
                            X937Record27 r27 = new X937Record27();
                            r27.PopulateFromDB(rdr27, 1, fsX937, strDBConn);
                            arRecords.Add(r27);
                        }
                        rdr27.Close();
                    }

                    //-- Type 28 x937 Record(s) ---
                    List<SqlParameter> lstparms28 = new List<SqlParameter>(2);
                    lstparms28.Add(new SqlParameter("@ItemID", nItemID));
                    // The type 28 lookup is the only child query that takes the
                    // IncludeInternalRecords flag.
                    lstparms28.Add(new SqlParameter("@IncludeInternalRecords", bIncludeInternalRecords));

                    SqlDataReader rdr28 = DBHelper.GetReader(conn, "_X937_28_AddendumC_Retrieve_ByFK", CommandType.StoredProcedure, lstparms28);
                    lstparms28.Clear();
                    if (rdr28 != null)
                    {
                        while (rdc.Read(rdr28))
                        {
                            X937Record28 r28 = new X937Record28();
                            r28.PopulateFromDB(rdr28, 1, fsX937, strDBConn);
                            arRecords.Add(r28);
                        }
                        rdr28.Close();
                    }

                    //-- Type 68 (eBLP Metadata) x937 Record(s) ---
                    if (RemoveRecord68s == false)
                    {
                        // The reader here comes from X937Record68 itself instead of DBHelper,
                        // keyed by the same item ID.
                        SqlDataReader rdr68 = X937Record68.GetSqlDataReader("@ItemID", nItemID, strDBConn);
                        if (rdr68 != null)
                        {
                            while (rdc.Read(rdr68))
                            {
                                X937Record68 r68 = new X937Record68();
                                r68.PopulateFromDB(rdr68, 1, fsX937, strDBConn);
                                arRecords.Add(r68);
                            }
                            rdr68.Close();
                        }
                    }

                    //--- Type 50, 52 and 54 x937 Records (optional) ---
                    // Offset 16,7,8,9 of the X9.25 file ('Number of Records Associated with bundle collection')
                    // is not maintained with 'IncludeImages'. Leaving it (NumRecords) as past count.
                    long imageFilenameId = StringEx.ToInteger(r25.ImageFileID, StringEx.EIntNull.NegOne);

                    // A positive explicit imageFileId takes priority over the value parsed from
                    // ImageFileID. For example, imageFileId 7 gives 7 here, while a null
                    // imageFileId leaves whatever ImageFileID parsed to.
                    if ((imageFileId ?? 0) > 0)
                    {
                        imageFilenameId = imageFileId??0;
                    }

                    // A usable image file ID sends image reads to that separate file; -1 (for
                    // example when ImageFileID does not parse as a number under EIntNull.NegOne)
                    // falls back to the main X937 stream.
                    if (imageFilenameId != -1)
                    {
                        // The separate image file is opened per item and closed after its images
                        // are read, and images are fetched with bGetImages forced to true
                        // regardless of the caller's flag.
                        FileStream fsImage = X9File.OpenForRead(FileHelper.GetFullFileName(imageFilenameId, conn));
                        GetImageRecords(nItemID, -1, -1, arRecords, fsImage, true, strDBConn, null);

                        if (fsImage != null)
                            fsImage.Close();
                    }
                    else
                        GetImageRecords(nItemID, -1, -1, arRecords, fsX937, bGetImages, strDBConn, null);
                }

                // Closed only after every item row and its children have been processed, since the
                // loop reads the next item row from this reader after each item's child queries.
                rdr.Close();
            }
        }

        public static void GetReturnItemRecords(long nReturnItemID, long nBundleID, List<BaseRecord> arRecords, FileStream fsX937, bool bGetImages, string strDBConn)
        {
            SqlDataReader rdr = null;
            ConnectionInfo conn = new ConnectionInfo(strDBConn);

            if (nReturnItemID == -1 && nBundleID == -1)
                throw new Exception("Need to pass in an ReturnItemID or BundleID to the GetReturnItemRecords() method.");

            List<SqlParameter> lstparms = new List<SqlParameter>(1);

            // Each ID becomes a parameter only when it is not -1, so the list holds one or two
            // entries.
            if (nBundleID != -1)
                lstparms.Add(new SqlParameter("@BundleID", nBundleID));

            if (nReturnItemID != -1)
                lstparms.Add(new SqlParameter("@ReturnItemID", nReturnItemID));

            rdr = DBHelper.GetReader(conn, "_X937_31_ReturnItem_Retrieve_ByFK", CommandType.StoredProcedure, lstparms);

            RetryDBCommand rdc = new RetryDBCommand();
            rdc.Log = new DBLogger();
            rdc.NumberOfRetries = 10;
            rdc.WaitBetweenRetriesMs = 100;

            if (rdr != null)
            {
                while (rdc.Read(rdr))
                {
                    // Column 0 is the return item ID for this row and keys every addendum and
                    // image query that follows.
                    nReturnItemID = rdr.GetInt64(0);

                    //-- Type 31 x937 Record ---
                    X937Record31 r31 = new X937Record31();
                    r31.PopulateFromDB(rdr, 1, fsX937, strDBConn);
                    // r31 is passed on to GetImageRecords so that its ReturnRef is assigned to
                    // each type 52 record read for this return.
                    arRecords.Add(r31);

                    //-- Type 32 x937 Record ---
                    SqlDataReader rdr32 = DBHelper.GetSqlDataReader("_X937_32_ReturnAddendumA_Retrieve_ByFK", "@ReturnItemID", nReturnItemID, strDBConn);
                    if (rdr32 != null)
                    {
                        while (rdc.Read(rdr32))
                        {
                            X937Record32 r32 = new X937Record32();
                            r32.PopulateFromDB(rdr32, 1, fsX937, strDBConn);
                            arRecords.Add(r32);
                        }
                        rdr32.Close();
                    }

                    //-- Type 33 x937 Record ---
                    SqlDataReader rdr33 = DBHelper.GetSqlDataReader("_X937_33_ReturnAddendumB_Retrieve_ByFK", "@ReturnItemID", nReturnItemID, strDBConn);
                    if (rdr33 != null)
                    {
                        while (rdc.Read(rdr33))
                        {
                            X937Record33 r33 = new X937Record33();
                            r33.PopulateFromDB(rdr33, 1, fsX937, strDBConn);
                            arRecords.Add(r33);
                        }
                        rdr33.Close();
                    }

                    //-- Type 34 x937 Record ---
                    SqlDataReader rdr34 = DBHelper.GetSqlDataReader("_X937_34_ReturnAddendumC_Retrieve_ByFK", "@ReturnItemID", nReturnItemID, strDBConn);
                    if (rdr34 != null)
                    {
                        while (rdc.Read(rdr34))
                        {
                            X937Record34 r34 = new X937Record34();
                            r34.PopulateFromDB(rdr34, 1, fsX937, strDBConn);
                            arRecords.Add(r34);
                        }
                        rdr34.Close();
                    }

                    //-- Type 35 x937 Record ---
                    SqlDataReader rdr35 = DBHelper.GetSqlDataReader("_X937_35_ReturnAddendumD_Retrieve_ByFK", "@ReturnItemID", nReturnItemID, strDBConn);
                    if (rdr35 != null)
                    {
                        while (rdc.Read(rdr35))
                        {
                            X937Record35 r35 = new X937Record35();
                            r35.PopulateFromDB(rdr35, 1, fsX937, strDBConn);
                            arRecords.Add(r35);
                        }
                        rdr35.Close();
                    }

                    //--- Type 50, 52 and 54 x937 Records (optional) ---
                    // Offset 16,7,8,9 of the X9.25 file ('Number of Records Associated with bundle collection')
                    // is not maintained with 'IncludeImages'. Leaving it (NumRecords) as past count.
                    GetImageRecords(-1, nReturnItemID, -1, arRecords, fsX937, bGetImages, strDBConn, r31);
                }

                rdr.Close();
            }

            return;
        }

        /// <summary>
        /// Reads credit items by bundle (which wins when both IDs are set) or by credit item ID. It
        /// appends one type 61 record per row, built with channelID, followed directly by that
        /// credit's image records, with no addendum records in between.
        /// </summary>
        public static void GetCreditItemRecords(long nCreditItemID, long nBundleID, List<BaseRecord> arRecords, FileStream fsX937, bool bGetImages, string strDBConn, int channelID)
        {
            SqlDataReader rdr = null;
            ConnectionInfo conn = new ConnectionInfo(strDBConn);

            if (nCreditItemID == -1 && nBundleID == -1)
                throw new Exception("Need to pass in an CreditItemID or BundleID to the GetCreditItemRecords() method.");

            else if (nBundleID != -1)
            {
                List<SqlParameter> lstparms = new List<SqlParameter>(1);
                lstparms.Add(new SqlParameter("@BundleID", nBundleID));

                rdr = DBHelper.GetReader(conn, "_X937_61_CreditItem_Retrieve_ByFK", CommandType.StoredProcedure, lstparms);

                lstparms.Clear();
            }
            else
                rdr = DBHelper.GetSqlDataReader("_X937_61_CreditItem_Retrieve_ByFK", "@CreditItemID", nCreditItemID, strDBConn);

            RetryDBCommand rdc = new RetryDBCommand();
            rdc.Log = new DBLogger();
            rdc.NumberOfRetries = 10;
            rdc.WaitBetweenRetriesMs = 100;

            if (rdr != null)
            {
                while (rdc.Read(rdr))
                {
                    // Column 0 holds the credit item ID used as the image lookup key below.
                    nCreditItemID = rdr.GetInt64(0);

                    //-- Type 61 x937 Record ---
                    X937Record61 r61 = new X937Record61(channelID);
                    r61.PopulateFromDB(rdr, 1, fsX937, strDBConn);
                    arRecords.Add(r61);

                    //--- Type 50, 52 and 54 x937 Records (optional) ---
                    // Offset 16,7,8,9 of the X9.25 file ('Number of Records Associated with bundle collection')
                    // is not maintained with 'IncludeImages'. Leaving it (NumRecords) as past count.
                    GetImageRecords(-1, -1, nCreditItemID, arRecords, fsX937, bGetImages, strDBConn, null);
                }

                rdr.Close();
            }

            return;
        }

        /// <summary>
        /// Looks up type 50 image view details by one foreign key, appending each 50 record
        /// followed by its 52 data records and its 54 analysis records. o31 is null for item and
        /// credit images, so ReturnRef stays null on their 52 records.
        /// </summary>
        internal static void GetImageRecords(long nItemID, long nReturnID, long nCreditID, List<BaseRecord> arRecords, FileStream fsX937, bool bGetImages, string strDBConn, X937Record31 o31)
        {
            int nEntries = 0;
            long nImgDetailID = -1;
            string strColumn = "";
            long lngRefID = 0;

            // Determine which FK to use. These IDs are mutually exlusive.
            List<SqlParameter> lstparms = new List<SqlParameter>();

            // If more than one ID were not -1, later checks would overwrite earlier ones, so
            // credit beats return beats item. Callers in this class pass exactly one non -1 ID.
            if (nItemID != -1)
            {
                strColumn = "@ItemID";
                lngRefID = nItemID;
            }

            if (nReturnID != -1)
            {
                strColumn = "@ReturnItemID";
                lngRefID = nReturnID;
            }

            if (nCreditID != -1)
            {
                strColumn = "@CreditItemID";
                lngRefID = nCreditID;
            }

            RetryDBCommand rdc = new RetryDBCommand();
            rdc.Log = new DBLogger();
            rdc.NumberOfRetries = 10;
            rdc.WaitBetweenRetriesMs = 100;

            // The stored procedure parameter name is the one chosen above, so the same procedure
            // serves items, returns and credits.
            SqlDataReader rdr = DBHelper.GetSqlDataReader("_X937_50_ImageViewDetails_Retrieve_ByFK", strColumn, lngRefID, strDBConn);
            if (rdr != null)
            {
                while (rdc.Read(rdr))
                {
                    nEntries++;

                    // Column 0 is the image detail ID, the foreign key for both the 52 and 54
                    // lookups of this view.
                    nImgDetailID = rdr.GetInt64(0);

                    //Create the X937Record50 record.
                    X937Record50 r50 = new X937Record50();
                    // r50 must be populated before its 52 records are built, because IsFrontImage
                    // is computed from r50.ViewSideIndicator: "0" gives true, and any other value
                    // gives false.
                    r50.PopulateFromDB(rdr, 1, fsX937, strDBConn);
                    arRecords.Add(r50);

                    //Run the SP to get all of the X937Record52 records with this ID.
                    SqlDataReader rdr52 = DBHelper.GetSqlDataReader("_X937_52_ImageViewData_Retrieve_ByFK", "@ImgDetailID", nImgDetailID, strDBConn);
                    if (rdr52 != null)
                    {
                        while (rdc.Read(rdr52))
                        {
                            //Create the X937Record52 record.
                            X937Record52 r52 = new X937Record52()
                            {
                                RetrieveVariableLengthData = bGetImages,
                                ReturnRef = o31?.ReturnRef,
                                
                                //To find orientation will have to check the X937Record50 record
                                IsFrontImage = r50.ViewSideIndicator == "0"
                            };

                            // The initializer sets RetrieveVariableLengthData, ReturnRef and
                            // IsFrontImage before PopulateFromDB runs, so they are already in
                            // place during population.
                            r52.PopulateFromDB(rdr52, 1, fsX937, strDBConn);

                                arRecords.Add(r52);
                            }

                        rdr52.Close();
                    }

                    //Run the SP to get all of the X937Record54 records with this ID.
                    SqlDataReader rdr54 = DBHelper.GetSqlDataReader("_X937_54_ImageViewAnalysis_Retrieve_ByFK", "@ImgDetailID", nImgDetailID, strDBConn);
                    if (rdr54 != null)
                    {
                        while (rdc.Read(rdr54))
                        {
                            //Create the X937Record54 record.
                            X937Record54 r54 = new X937Record54();
                            r54.PopulateFromDB(rdr54, 1, fsX937, strDBConn);
                            arRecords.Add(r54);
                        }
                        rdr54.Close();
                    }
                }

                // The outer reader is closed only after every image detail row and its 52/54
                // children have been read.
                rdr.Close();
            }

            return;
        }
        #endregion Reading Records
    }
}
