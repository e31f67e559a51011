/*
 * Assembles ordered lists of X9.37 records for export and saves them to the database through
 * X9File. There are three build paths: converting stored return items to forward records,
 * converting forward items to returns, and copying forward items unchanged. Each build adds a file
 * header (01) and a cash letter header (10), then the item records. A bundle header (20) starts
 * before the first item and again after every 1000 items, and a 70 closes the bundle before it.
 * The build then adds 70, 90 and 99 and runs X9File.RecalcControlRecords and
 * RecountAddendumRecords over the finished list. The Insert helpers edit a list in place by
 * walking it backwards. The Save methods take a finished list and write it through X937 loading
 * with every duplicate check turned off.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Data.SqlClient;

using MelsaRia.Tools;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9SQL.Query;
using MelsaRia.X9SQL.Import;

namespace MelsaRia.X9SQL.Export
{
    /// <summary>
    /// Holds no state of its own; every method works only on its arguments and on the record lists
    /// passed to it.
    /// </summary>
    public static class ExportRecords
    {

        /// <summary>
        /// Adds one endorsement record (28) after the last 28 in each unbroken run of 28s, copying
        /// it with today's export date and a record number one higher. Walking backwards means an
        /// insert at i + 1 never moves the records still to be visited. The return reason moves to
        /// the new last 28. Example: [25, 26, 28(1), 28(2), 50] becomes [25, 26, 28(1), 28(2),
        /// 28(3), 50], and 28(2) loses its return reason.
        /// </summary>
        internal static void Insert28Records(ExportOptions _ExportOptions, ref List<BaseRecord> arRecords)
        {
            // True once a copy has been inserted for the current run, so earlier 28s in the same
            // run are skipped; any other record type resets it.
            bool added = false;
            // loop backwards
            for (int i = arRecords.Count - 1; i >= 0; i--)
            {
                BaseRecord b = arRecords[i];

                // last record was not a 28 but this one was...
                if (b.Type != X937RecordType.X937Record28)
                {
                    added = false;
                }
                else if (!added)
                {
                    // this is the last 28 record and we have not inserted another...
                    X937Record28 x28 = (X937Record28)b;
                    X937Record28 y28 = new X937Record28();
                    y28.EndorsingBankRoutingNumber = x28.EndorsingBankRoutingNumber;
                    // The export's creation date string is converted to a DateTime here, unlike
                    // Insert35Records, which assigns the string directly.
                    y28.EndorsingBankEndorsementDate = _ExportOptions.CreateDateString.ToDateTime(true);
                    y28.TruncationIndicator = x28.TruncationIndicator;
                    y28.EndorsingBankItemSequenceNumber = x28.EndorsingBankItemSequenceNumber;
                    y28.EndorsingBankConversionIndicator = x28.EndorsingBankConversionIndicator;
                    y28.EndorsingBankCorrectionIndicator = x28.EndorsingBankCorrectionIndicator;
                    y28.ReturnReason = x28.ReturnReason;
                    y28.UserField = x28.UserField;
                    y28.Reserved = x28.Reserved;
                    // increment..
                    try
                    {
                        // A record number of "2" becomes "3". If the conversion throws, the catch
                        // below keeps the original's number unchanged.
                        int iRecordNumber = x28.CheckDetailAddendumCRecordNumber.ToInteger();
                        iRecordNumber++;
                        y28.CheckDetailAddendumCRecordNumber = iRecordNumber.ToString();
                    }
                    catch (Exception)
                    {
                        // default..
                        y28.CheckDetailAddendumCRecordNumber = x28.CheckDetailAddendumCRecordNumber;
                    }


                    // remove return reason info from original!..
                    x28.ReturnReason = "";

                    // Goes directly after the 28 being copied. Because the loop moves downward,
                    // the new record at i + 1 is never visited.
                    arRecords.Insert(i + 1, y28);
                    added = true;
                }
            }
        }

        /// <summary>
        /// Adds a BOFD addendum (26) for each item walked backwards. If a check detail (25) already
        /// has 26s, a new 26 numbered one above the last of them goes after that last one. If a 25
        /// has no 26, a new 26 numbered 1 with truncation indicator "Y" goes directly after the 25.
        /// The new 26 carries the origin routing number, today's date and, when RRN is not blank,
        /// RRN as its item sequence number.
        /// </summary>
        internal static void Insert26Records(ExportOptions _ExportOptions, ref List<BaseRecord> arRecords, string RRN)
        {
            bool added = false;
            // Set after an insert so that the 25 owning the 26 run just handled is passed over
            // instead of getting a second 26. It is cleared again when that 25 is reached.
            bool bNeedsIgnore = false;
            // loop backwards
            for (int i = arRecords.Count - 1; i >= 0; i--)
            {
                BaseRecord b = arRecords[i];

                // Only a 26 that starts a run (seen from the end) or a 25 that still lacks a 26
                // reaches the insert code below. Traces: [25, 26(1), 28] gives [25, 26(1), 26(2),
                // 28], where the 25 is then skipped through bNeedsIgnore. [25, 28] gives [25,
                // 26(1), 28].
                if (b.Type != X937RecordType.X937Record25 || bNeedsIgnore)
                {
                    if (b.Type == X937RecordType.X937Record25)
                    {
                        bNeedsIgnore = false;
                    }

                    // Any record other than a 26 ends the current run, so the next 26 met further
                    // back starts a new one.
                    if (b.Type != X937RecordType.X937Record26)
                    {
                        added = false;
                        continue;
                    }
                    else if (added)
                    {
                        continue;
                    }
                }

                X937Record26 r26;
                // "N" when an existing 26 is followed; changed to "Y" when the 26 is synthesised
                // for a bare 25.
                string sTruncInd = "N";

                if (b.Type == X937RecordType.X937Record26)
                {
                    r26 = (X937Record26)b;
                } else {
                    // A placeholder with record number "0", so the increment below gives the new
                    // 26 number 1 and empty user and reserved fields.
                    r26 = new X937Record26();
                    r26.UserField = "";
                    r26.Reserved = "";
                    r26.CheckDetailAddendumARecordNumber = "0";
                    sTruncInd = "Y";
                }

                // the last 26 record and no more were inserted...
                X937Record26 x26 = new X937Record26();
                // The inserted 26 always takes the origin routing and the current system date, not
                // values from the 26 it follows.
                x26.BOFDRoutingNumber = _ExportOptions.OriginRoutingNum;
                x26.BOFDBusinessDate = DateTime.Now.ToYYYYMMDD();
                x26.TruncationIndicator = sTruncInd;
                x26.UserField = r26.UserField;
                x26.Reserved = r26.Reserved;

                // does this item have an RRN? 
                // if so, use it.
                if (!string.IsNullOrWhiteSpace(RRN))
                {
                    // With a blank RRN the sequence number stays as the new X937Record26 leaves
                    // it.
                    x26.BOFDItemSequenceNumber = RRN;
                }

                // increment..
                try
                {
                    // Same increment-or-keep rule as the 28 copy: "1" becomes "2", and a value
                    // that fails conversion is kept as is.
                    int iRecordNumber = r26.CheckDetailAddendumARecordNumber.ToInteger();
                    iRecordNumber++;
                    x26.CheckDetailAddendumARecordNumber = iRecordNumber.ToString();
                }
                catch (Exception)
                {
                    // default..
                    x26.CheckDetailAddendumARecordNumber = r26.CheckDetailAddendumARecordNumber;
                }

                // Inserted after index i. That is after the last 26 of the run or directly after
                // the bare 25, so the 26 stays within its item.
                arRecords.Insert(i + 1, x26);
                added = true;
                // Stops the owning 25 from triggering a second insert on the next step back.
                bNeedsIgnore = true;

                // A 25 that just received its own 26 has no further 26 run to skip, so the flag is
                // cleared at once.
                if (b.Type == X937RecordType.X937Record25)
                {
                    bNeedsIgnore = false;
                }
            }
        }
        //
        // Create a group of x9 forward records from a group of return item details...
        //
        internal static List<BaseRecord> ConvertReturnToForwardRecords(List<ItemDetail> _Items, ConnectionInfo conn, ExportOptions _ExportOptions)
        {


            // Turns each item's stored return records into forward records via GetAsForwardItems
            // and wraps them in file, cash letter and bundle records. The list order is 01, 10,
            // then for each bundle 20, items, 70, and finally 90 and 99.
            List<BaseRecord> arRecords = new List<BaseRecord>();
            bool insertEndorsement = _ExportOptions.InsertEndorsement;
            bool insertBOFD = _ExportOptions.InsertBOFD;

            // Header records are built from the export options; their totals are left for
            // RecalcControlRecords below.
            arRecords.Add(Generate01(conn.ConnectionString, _ExportOptions));
            arRecords.Add(Generate10(conn.ConnectionString, _ExportOptions, true));

            // Bundle numbers start at 1; the counter is raised before each new 20 and passed to
            // Generate20.
            int nBundleCounter = 0;

            int nBundleItemCounter = 0;

            foreach (var _Item in _Items)
            {
                // have to handle multpile items per bundle..
                if (nBundleItemCounter == 0 || nBundleItemCounter >= 1000)
                {
                    // A 70 closes the previous bundle only when one is open, so the first item
                    // gets a 20 with no 70 before it. Example: 2500 items give three bundles of
                    // 1000, 1000 and 500.
                    if (nBundleItemCounter > 0)
                    {
                        arRecords.Add(Generate70(conn.ConnectionString, _ExportOptions));
                    }
                    nBundleCounter++;
                    // The options' destination routing number is passed as the bundle destination.
                    arRecords.Add(Generate20(conn.ConnectionString, _ExportOptions, nBundleCounter, _ExportOptions.DestinationRoutingNum));
                    nBundleItemCounter = 0;
                }

                // Each item contributes its converted forward records, which may include inserted
                // 26s and 28s depending on the options.
                arRecords.AddRange(GetAsForwardItems(_Item, conn.ConnectionString, _ExportOptions));

                nBundleItemCounter++;
            }

            // This 70 closes the last open bundle; 90 and 99 close the cash letter and the file.
            arRecords.Add(Generate70(conn.ConnectionString, _ExportOptions));
            arRecords.Add(Generate90(conn.ConnectionString, _ExportOptions));
            arRecords.Add(Generate99(conn.ConnectionString, _ExportOptions));

            // Runs only after every record is in place, because the control records are filled
            // from the complete list; the addendum recount follows.
            X9File.RecalcControlRecords(arRecords);

            X9File.RecountAddendumRecords(arRecords);

            // create return object and return..
            return arRecords;
        }

        /// <summary>
        /// Builds a file that repeats stored forward items as they are through CopyForwardItems,
        /// using the same 01/10/20/70/90/99 frame and 1000-item bundles. isReturn only sets the
        /// returns indicator of the cash letter header.
        /// </summary>
        internal static List<BaseRecord> CopyForwardRecords(List<ItemDetail> _Items, ConnectionInfo conn, ExportOptions _ExportOptions, bool isReturn = false)
        {


            List<BaseRecord> arRecords = new List<BaseRecord>();
            arRecords.Add(Generate01(conn.ConnectionString, _ExportOptions));
            // With the default isReturn of false the 10 record's returns indicator is blank; true
            // gives "R".
            X937Record10 record10 = Generate10(conn.ConnectionString, _ExportOptions, isReturn);
            arRecords.Add(record10);

            int nBundleCounter = 0;

            int nBundleItemCounter = 0;

            foreach (var _Item in _Items)
            {
                // have to handle multpile items per bundle..
                if (nBundleItemCounter == 0 || nBundleItemCounter >= 1000)
                {
                    if (nBundleItemCounter > 0)
                    {
                        arRecords.Add(Generate70(conn.ConnectionString, _ExportOptions));
                    }
                    nBundleCounter++;
                    X937Record20 record20 = Generate20(conn.ConnectionString, _ExportOptions, nBundleCounter, _ExportOptions.DestinationRoutingNum);
                    // Unlike the conversion paths, bundles in a copied file carry no return
                    // location routing number.
                    record20.ReturnLocationRoutingNumber = string.Empty;
                    arRecords.Add(record20);
                    nBundleItemCounter = 0;
                }

                arRecords.AddRange(CopyForwardItems(_Item, conn.ConnectionString, _ExportOptions));
                // After each item is appended, every record gathered so far, headers included, has
                // its ID set to -1. This is the same value the conversion paths assign to records
                // taken from stored items.
                foreach (BaseRecord rec in arRecords)
                    rec.ID = -1;

                nBundleItemCounter++;
            }

            // Closes the last bundle and adds the cash letter and file controls before totals are
            // recalculated.
            arRecords.Add(Generate70(conn.ConnectionString, _ExportOptions));
            arRecords.Add(Generate90(conn.ConnectionString, _ExportOptions));
            arRecords.Add(Generate99(conn.ConnectionString, _ExportOptions));

            X9File.RecalcControlRecords(arRecords);

            X9File.RecountAddendumRecords(arRecords);

            // create return object and return..
            return arRecords;
        }

        /// <summary>
        /// Builds a return file from forward items via GetAsReturnItems, in the same
        /// 01/10/20/70/90/99 frame with 1000 items per bundle. nInvalidItems is passed through by
        /// reference to GetAsReturnItems.
        /// </summary>
        internal static List<BaseRecord> ConvertForwardToReturnRecords(List<ItemDetail> _Items, ConnectionInfo conn, ExportOptions _ExportOptions, ref int nInvalidItems)
        {


            List<BaseRecord> arRecords = new List<BaseRecord>();

            bool bReturnItem = false;

            arRecords.Add(Generate01(conn.ConnectionString, _ExportOptions));
            arRecords.Add(Generate10(conn.ConnectionString, _ExportOptions, true));

            int nBundleCounter = 0;

            int nBundleItemCounter = 0;

            foreach (var _Item in _Items)
            {
                
                // A single item with a positive ItemID is enough for Insert35Records to run over
                // the whole list afterwards.
                if ((_Item.ItemID ?? 0) > 0)
                {
                    bReturnItem = true;
                }

                // have to handle multpile items per bundle..
                if (nBundleItemCounter == 0 || nBundleItemCounter >= 1000)
                {
                    if (nBundleItemCounter > 0)
                    {
                        arRecords.Add(Generate70(conn.ConnectionString, _ExportOptions));
                    }
                    nBundleCounter++;
                    arRecords.Add(Generate20(conn.ConnectionString, _ExportOptions, nBundleCounter, _ExportOptions.DestinationRoutingNum));
                    nBundleItemCounter = 0;
                }

                // Items that already have a return id come back as stored returns; others are
                // converted from their forward records.
                arRecords.AddRange(GetAsReturnItems(_Item, conn.ConnectionString, _ExportOptions, ref nInvalidItems));

                nBundleItemCounter++;
            }

            arRecords.Add(Generate70(conn.ConnectionString, _ExportOptions));
            arRecords.Add(Generate90(conn.ConnectionString, _ExportOptions));
            arRecords.Add(Generate99(conn.ConnectionString, _ExportOptions));

            // Insert35Records runs after 99 is added and before the recount, so each inserted 35
            // is included in the addendum counts and control totals.
            if (bReturnItem)
            {
                Insert35Records(_ExportOptions, ref arRecords);
            }

            X9File.RecalcControlRecords(arRecords);

            X9File.RecountAddendumRecords(arRecords);

            // create return object and return..
            return arRecords;
        }
        /// <summary>
        /// Adds a return addendum D (35) after the last 35 in each unbroken run, walking backwards
        /// as Insert28Records does. A 35 made from an internal endorsement carries temporary fields
        /// from Convert28To35; these give the new 35 the item's own return reason and return
        /// routing number. The original 35's return reason is then cleared.
        /// </summary>
        internal static void Insert35Records(ExportOptions _ExportOptions, ref List<BaseRecord> arRecords)
        {
            bool added = false;
            // loop backwards
            for (int i = arRecords.Count - 1; i >= 0; i--)
            {
                BaseRecord b = arRecords[i];

                // last record was not a 35 but this one was...
                if (b.Type != X937RecordType.X937Record35)
                {
                    added = false;
                }
                else if (!added)
                {
                    // this is the last 35 record and we have not inserted another...
                    X937Record35 x28 = (X937Record35)b;
                    X937Record35 y35 = new X937Record35();
                    // The creation date string is stored as is in the YYYYMMDD form of the
                    // endorsement date.
                    y35.EndorsingBankEndorsementDateYYYYMMDD = _ExportOptions.CreateDateString;
                    y35.TruncationIndicator = x28.TruncationIndicator;
                    y35.EndorsingBankItemSequenceNumber = x28.EndorsingBankItemSequenceNumber;
                    y35.EndorsingBankConversionIndicator = x28.EndorsingBankConversionIndicator;
                    y35.EndorsingBankCorrectionIndicator = x28.EndorsingBankCorrectionIndicator;
                    // TempReturnReason is set only by Convert28To35 for internal endorsements;
                    // otherwise the copied 35's own return reason is used.
                    y35.ReturnReason = (x28.TempReturnReason != null) ? (x28.TempReturnReason) : (x28.ReturnReason);
                    // The routing choice depends on TempReturnReason being non-null, so both
                    // temporary fields are used together or not at all.
                    y35.EndorsingBankRoutingNumber = x28.TempReturnReason != null ? x28.TempRoutingNum : x28.EndorsingBankRoutingNumber;
                    y35.UserField = x28.UserField;
                    y35.Reserved = x28.Reserved;
                    // increment..
                    try
                    {
                        // Increment-or-keep: "2" becomes "3", and a number that fails conversion
                        // is copied unchanged.
                        int iRecordNumber = x28.ReturnAddendumDRecordNumber.ToInteger();
                        iRecordNumber++;
                        y35.ReturnAddendumDRecordNumber = iRecordNumber.ToString();
                    }
                    catch (Exception)
                    {
                        // default..
                        y35.ReturnAddendumDRecordNumber = x28.ReturnAddendumDRecordNumber;
                    }


                    // remove return reason info from original!..
                    x28.ReturnReason = "";

                    // Placed right after the 35 being copied; walking downward keeps the remaining
                    // indices valid.
                    arRecords.Insert(i + 1, y35);
                    added = true;
                }
            }
        }


        //
        // This function saves the file
        //
        internal static X9File SaveReturnRecords(ConnectionInfo conn, List<BaseRecord> _arRecords, string _CompletedFolder, string _FileName)
        {


            // Wraps a finished record list in an X9File and saves it through SaveX937File. The
            // records are taken as built: no sequence numbers are generated, no 28s are inserted
            // and no duplicate checks run.
            X9File _File = new X9File(conn);

            _File.FinalFileRestingDirectory = _CompletedFolder;
            _File.FileName = _FileName;

            _File.WriteToEventLog = true;

            _File.Records = _arRecords;

            _File.ChannelID = 1;
            // CalcFileRef(0) gives the file reference; channel 1 is also hard-set in Generate01.
            _File.FileRef = X9File.CalcFileRef(0);


            // save the file to the DB..
            LoadOptions loadOptions = new LoadOptions();
            // Duplicate files are allowed, and image, item, MICR and sequence-number duplicate
            // checks are all turned off. As a result, saving the same list twice is not rejected
            // by these checks.
            loadOptions.AllowDuplicateFiles = true;
            loadOptions.AutoGenerateSeqNums = false;
            loadOptions.AutoInsert28Records = false;
            loadOptions.CheckForDuplicateImages = false;
            loadOptions.CheckForDuplicateItems = false;
            loadOptions.CheckForDuplicateMicr = false;
            loadOptions.CheckForDuplicateSeqNums = false;
            loadOptions.FinalFileRestingDirectory = _CompletedFolder;
            loadOptions.ConserveMemory = false;
            loadOptions.ChannelID = _File.ChannelID;
            loadOptions.FileRef = _File.ChannelID;

            _File.SaveX937File(loadOptions, conn);

            return _File;

        }
        /// <summary>
        /// Has the same body as SaveReturnRecords: an X9File on channel 1 with a reference from
        /// CalcFileRef(0), saved with every duplicate check and auto-generation turned off.
        /// </summary>
        internal static X9File SaveForwardRecordsToDB(ConnectionInfo conn, List<BaseRecord> _arRecords, string _CompletedFolder, string _FileName)
        {
            X9File _File = new X9File(conn);

            _File.FinalFileRestingDirectory = _CompletedFolder;
            _File.FileName = _FileName;

            _File.WriteToEventLog = true;

            _File.Records = _arRecords;

            _File.ChannelID = 1;
            _File.FileRef = X9File.CalcFileRef(0);


            // save the file to the DB..
            LoadOptions loadOptions = new LoadOptions();
            // Uses the same load settings as SaveReturnRecords, so a forward list is also saved
            // with no duplicate detection.
            loadOptions.AllowDuplicateFiles = true;
            loadOptions.AutoGenerateSeqNums = false;
            loadOptions.AutoInsert28Records = false;
            loadOptions.CheckForDuplicateImages = false;
            loadOptions.CheckForDuplicateItems = false;
            loadOptions.CheckForDuplicateMicr = false;
            loadOptions.CheckForDuplicateSeqNums = false;
            loadOptions.FinalFileRestingDirectory = _CompletedFolder;
            loadOptions.ConserveMemory = false;
            loadOptions.ChannelID = _File.ChannelID;
            loadOptions.FileRef = _File.ChannelID;

            _File.SaveX937File(loadOptions, conn);

            return _File;
        }

        /// <summary>
        /// Maps one stored return record onto its forward counterpart: 31→25, 32→26 and 35→28
        /// become new objects. 50, 52, 27 and 54 are the same objects, changed in place and given
        /// ID -1. A 33 yields null, and its auxiliary on-us comes back through _AuxOnUs for the
        /// caller to place on the preceding 25. Any other type throws.
        /// </summary>
        private static BaseRecord ConvertRecordToForward(BaseRecord rReturn, ItemDetail _Item, ExportOptions _ExportOptions, out string _AuxOnUs)
        {
            BaseRecord record = null;
            _AuxOnUs = null;
            switch (rReturn.Type)
            {
                case X937RecordType.X937Record31:
                    record = Convert31To25((X937Record31)rReturn, _Item);
                    break;
                case X937RecordType.X937Record32:
                    record = Convert32To26((X937Record32)rReturn);
                    break;
                case X937RecordType.X937Record33:
                    // No forward record is produced for a 33; only its auxiliary on-us field is
                    // kept.
                    X937Record33 r33 = (X937Record33)rReturn;
                    _AuxOnUs = r33.AuxilliaryOnUs;
                    break;
                case X937RecordType.X937Record35:
                    record = Convert35To28((X937Record35)rReturn, _Item);
                    break;
                case X937RecordType.X937Record50:
                    {
                        // The image view detail is reused, and both item links are cleared so it
                        // no longer points at its stored item.
                        X937Record50 r = (X937Record50)rReturn;
                        r.ItemID = null;
                        r.ReturnItemID = null;
                        record = r;
                    }
                    record.ID = -1;
                    record.ForeignKeyID = -1;
                    record.ForeignKeyID2 = -1;
                    break;
                case X937RecordType.X937Record52:
                    {
                        // The image view data gets a blank cycle number and the export's origin
                        // routing number and creation date.
                        X937Record52 r = (X937Record52)rReturn;
                        r.CycleNumber = " ";
                        r.ECEInstitutionRoutingNumber = _ExportOptions.OriginRoutingNum;
                        r.BundleBusinessDate = _ExportOptions.CreateDateString;
                        record = r;
                    }
                    record.ID = -1;
                    record.ForeignKeyID = -1;
                    record.ForeignKeyID2 = -1;
                    break;
                // Addendum B and image view analysis records pass through unchanged apart from
                // their cleared IDs.
                case X937RecordType.X937Record27:
                case X937RecordType.X937Record54:

                    record = rReturn;
                    record.ID = -1;
                    record.ForeignKeyID = -1;
                    record.ForeignKeyID2 = -1;
                    break;


                // Any type outside this set, such as a header or control record, stops the item's
                // conversion.
                default:
                    throw new Exception(string.Format("{0} is not a valid item record", rReturn.Type));
            }



            return record;
        }

        /// <summary>
        /// Loads one stored forward item's records unchanged. ItemID must be positive, otherwise
        /// the method throws with the item's amount and on-us. The source file is opened only when
        /// FullFileName names an existing file; otherwise a null stream is passed to ItemHelper.
        /// </summary>
        private static List<BaseRecord> CopyForwardItems(ItemDetail _Item, string _DBConnection, ExportOptions _ExportOptions)
        {


            List<BaseRecord> arForwardRecords = new List<BaseRecord>(); // returned
            FileStream fsForward = null;
            try
            {


                // A null ItemID counts as 0 here, so it also throws.
                if ((_Item.ItemID ?? 0) <= 0)
                {
                    throw new Exception(string.Format("Item does not have an id. Amount:{0} OnUs:{1}", _Item.ItemAmount, _Item.OnUs));
                }

                if (_Item.FullFileName != null && System.IO.File.Exists(_Item.FullFileName))
                {
                    fsForward = X9File.OpenForRead(_Item.FullFileName);
                }
                // GetItemRecords appends into arForwardRecords; the item's FileID is passed as the
                // last argument.
                ItemHelper.GetItemRecords(_Item.ItemID??0, -1, arForwardRecords, fsForward, false, false, true, _ExportOptions.RemoveRecord68s, _DBConnection,_Item.FileID);

            }
            finally
            {
                // Runs even when GetItemRecords throws, so the source file is always closed.
                if (fsForward != null)
                {
                    fsForward.Close();
                    fsForward.Dispose();
                }
            }

            return arForwardRecords;
        }

        /// <summary>
        /// Loads one item's stored return records, converts each through ConvertRecordToForward and
        /// fixes up the 25s. It then inserts 28 and 26 records as InsertEndorsement and InsertBOFD
        /// ask. Insert28Records runs before Insert26Records, and both work only on this item's
        /// list.
        /// </summary>
        private static List<BaseRecord> GetAsForwardItems(ItemDetail _Item, string _DBConnection, ExportOptions _ExportOptions)
        {
            
            List<BaseRecord> arRecords = new List<BaseRecord>(); // returned
            List<BaseRecord> arReturnRecords = new List<BaseRecord>(); // temp
            FileStream fsReturn = null;
            try
            {
                bool bInsertEndorsement = _ExportOptions.InsertEndorsement;
                bool bInsertBOFD = _ExportOptions.InsertBOFD;

                // ReturnItemID is nullable: a null id makes this comparison false and passes the
                // check.
                if (_Item.ReturnItemID <= 0)
                {
                    throw new Exception(string.Format("Item does not have an id. Amount:{0} OnUs:{1}", _Item.ItemAmount, _Item.OnUs));
                }
                if (_Item.FullFileName != null && System.IO.File.Exists(_Item.FullFileName))
                {
                    fsReturn = X9File.OpenForRead(_Item.FullFileName);

                }
                // .Value throws InvalidOperationException for a null ReturnItemID. The stream is
                // null when the file path is missing or does not exist.
                ItemHelper.GetReturnItemRecords((int)_Item.ReturnItemID.Value, -1, arReturnRecords, fsReturn,true, _DBConnection);

                try
                {
                    // Index in arRecords of the most recent 25, or -1 before any 25 has been
                    // added.
                    int nLastDirection = -1;
                    foreach (var r in arReturnRecords)
                    {
                        // covnert to a forward item.. 
                        r.ID = -1;
                        r.ID = -1;
                        r.ForeignKeyID = -1;
                        r.ForeignKeyID2 = -1;

                        string AuxOnUs;
                        // IDs and foreign keys are reset before conversion, so records passed
                        // through keep -1 as well.
                        var _record = ConvertRecordToForward(r, _Item,_ExportOptions,out AuxOnUs);

                        // The aux on-us of a 33 is written onto the 25 made from the 31 before it.
                        // A 33 that comes before any 25 has its value dropped.
                        if (r.Type== X937RecordType.X937Record33 && AuxOnUs!=null && nLastDirection!=-1)
                        {
                            X937Record25 r25 = (X937Record25)arRecords[nLastDirection];
                            r25.AuxilliaryOnUs = AuxOnUs;
                        }

                        if (_record != null)
                        {
                            // Every 25 gets the item's file id as its image file id, and the
                            // item's RRN when it has no sequence number.
                            if (_record.Type == X937RecordType.X937Record25)
                            {
                                X937Record25 r25 = (X937Record25)_record;
                                r25.ImageFileID = _Item.FileID.ToString();
                                if (string.IsNullOrWhiteSpace(r25.ECEInstitutionItemSequenceNumber))
                                    r25.ECEInstitutionItemSequenceNumber = _Item.RRN;
                                // Recorded before the Add, so Count is the index the 25 is about
                                // to take.
                                nLastDirection = arRecords.Count;
                                
                            }
                            
                            arRecords.Add(_record);
                        }
                    }

                    // IF we are inserting endorsement information
                    // then we should look for X9.37 record 28 and 
                    // need to insert a record there..
                    if (bInsertEndorsement)
                    {
                        Insert28Records(_ExportOptions, ref arRecords);
                    }

                    // Runs after the 28 inserts, so a new 26 numbered 1 lands right after its 25,
                    // ahead of any 28s.
                    if ( bInsertBOFD)
                    {
                        Insert26Records(_ExportOptions, ref arRecords, _Item.RRN);
                    }
                }
                catch (Exception ex)
                {
                    // Only the inner exception's message is carried into the new exception.
                    throw new Exception("Error converting forward item to a return item. " + ex.Message);
                }

            }
            finally
            {
                if (fsReturn != null)
                {
                    fsReturn.Close();
                    fsReturn.Dispose();
                }
            }

            return arRecords;
        }

        //
        // Convert a 31 to a 25 record...
        //
        public static X937Record25 Convert31To25(X937Record31 r31, ItemDetail _Item)
        {
            // Copies the payor routing number, check digit, on-us, amount, sequence number and
            // external processing code from the return. The documentation type is fixed at "G",
            // and the image file id is taken from the item.
            X937Record25 record = new X937Record25()
            {
                PayorBankRoutingNumber = r31.PayorBankRoutingNumber,
                PayorBankRoutingNumberCheckDigit = r31.PayorBankRoutingNumberCheckDigit,
                OnUs = r31.OnUs,
                ItemAmount = r31.ItemAmount,
                DocumentationTypeIndicator = "G",

            };

            record.ECEInstitutionItemSequenceNumber = r31.ECEInstitutionItemSequenceNumber;
            // external processing code..
            record.ExternalProcessingCode = r31.ExternalProcessingCode;

            // image file ID
            record.ImageFileID = _Item.FileID.ToString();


            return record;

        }

        /// <summary>
        /// Builds a return addendum B (33) from the item's auxiliary on-us, payor sequence number
        /// and payor business date. The payor bank and account names are left empty.
        /// </summary>
        public static X937Record33 Create33(ItemDetail _Item)
        {
            X937Record33 r33 = new X937Record33();
            r33.PayorBankName = "";
            r33.AuxilliaryOnUs = _Item.AuxOnUs;
            r33.PayorBankItemSequenceNumber = _Item.PayorSequenceNum;
            // When there is no payor business date, the field keeps the value the X937Record33
            // constructor gives it.
            if (_Item.PayorBusinessDate != null)
            {
                r33.PayorBankBusinessDate = _Item.PayorBusinessDate.Value.ToString("yyyyMMdd");
                
            }
            r33.PayorAccountName = "";
            return r33;
        }
        //
        // Convert a 32 to a 26 record...
        //
        public static X937Record26 Convert32To26(X937Record32 r32)
        {
            // Copies the BOFD fields of a return addendum A into a check detail addendum A. The
            // date is normalised through X9SQLField.ToYYYYMMDD, and the deposit account is left
            // empty.
            X937Record26 record = new X937Record26()
            {
                // check detail addendum A record number
                CheckDetailAddendumARecordNumber = r32.ReturnAddendumARecordNumber,
                // BOFD routing number
                BOFDRoutingNumber = r32.BOFDRoutingNumber,
                // BOFD business date
                BOFDBusinessDate = X9SQLField.ToYYYYMMDD(r32.BOFDBusinessDate),
                BOFDItemSequenceNumber = r32.BOFDItemSequenceNumber,

                // depository account number is unknown, set it to a default..
                BOFDDepositAccountNumber = "",
                // BOFD deposit branch
                BOFDDepositBranch = r32.BOFDDepositBranch,
                // payee name
                PayeeName = r32.PayeeName,
                // truncation indicator
                TruncationIndicator = r32.TruncationIndicator,
                // BOFD correction indicator
                BOFDCorrectionIndicator = r32.BOFDCorrectionIndicator,
                // conversion indicator...
                BOFDConversionIndicator = r32.BOFDConversionIndicator,
                // user field
                UserField = r32.UserField
            };
            return record;
        }


        //
        // Convert a 35 to a 28 record...
        //
        public static X937Record28 Convert35To28(X937Record35 r35, ItemDetail _Item)
        {
            // Copies a return addendum D back to a check detail addendum C with the same record
            // number, and fills Reserved with 21 spaces. The return reason is carried over, and
            // Insert28Records may later move it to a new last 28.
            X937Record28 record = new X937Record28()
            {
                // check detail addendum C record number
                CheckDetailAddendumCRecordNumber = r35.ReturnAddendumDRecordNumber,
                // endorsing bank routing number
                EndorsingBankRoutingNumber = r35.EndorsingBankRoutingNumber,
                // endorsing bank endorsement date
                EndorsingBankEndorsementDate = (r35.EndorsingBankEndorsementDate),

                // item sequence number...
                EndorsingBankItemSequenceNumber = r35.EndorsingBankItemSequenceNumber,

                // truncation indicator
                TruncationIndicator = r35.TruncationIndicator,
                // endorsing bank conversion indicator
                EndorsingBankConversionIndicator = r35.EndorsingBankConversionIndicator,
                // endorsing bank correction indicator
                EndorsingBankCorrectionIndicator = r35.EndorsingBankCorrectionIndicator,
                // user field
                UserField = r35.UserField,
                // other field
                Reserved = new string(' ', 21),
                // return reason..
                ReturnReason = r35.ReturnReason
            };
            return record;
        }
        //
        // Convert a 25 to a 31 record...
        //
        public static X937Record31 Convert25To31(X937Record25 r25, ItemDetail _Item)
        {
            // Builds a return (31) from a forward check detail. Money and MICR fields come from
            // the 25; the return reason, the catalyst code and the Returned status come from the
            // item.
            X937Record31 record = new X937Record31();
            record.PayorBankRoutingNumber = r25.PayorBankRoutingNumber;
            record.PayorBankRoutingNumberCheckDigit = r25.PayorBankRoutingNumberCheckDigit;
            record.OnUs = r25.OnUs;
            record.ItemAmount = r25.ItemAmount;
            // ReturnReasonChar and ReturnReasonCatalystCode come from the item detail, not from
            // the 25.
            record.ReturnReason = _Item.ReturnReasonChar;
            record.ReturnCatalystReason = _Item.ReturnReasonCatalystCode;
            record.ReturnDocumentationType = "G";
            // ReturnRef links the return to the forward item's id, or -1 when the item has none.
            record.ReturnRef = _Item.ItemID??-1;
            record.ItemStatus = EItemStatus.Returned;
            // When the item has no business date, the forward bundle date keeps its constructor
            // value.
            if (_Item.BusinessDate != null)
            {
                record.ForwardBundleDate = ((DateTime)_Item.BusinessDate).ToString("yyyyMMdd");
            }

            // ECE institution item sequence number....
            record.ECEInstitutionItemSequenceNumber = r25.ECEInstitutionItemSequenceNumber;

            // external processing code..
            record.ExternalProcessingCode = r25.ExternalProcessingCode;

            // return notification indicator
            record.ReturnNotificationIndicator = " ";
            // return archive type ind
            record.ReturnArchiveTypeIndicator = " ";

            // reserved..
            record.Reserved = new string(' ', 9);

            // image file ID
            record.ImageFileID = _Item.FileID.ToString();

            return record;

        }


        //
        // Create a default 32 record...
        //
        public static X937Record32 Create32(ItemDetail _Item)
        {
            // Builds a placeholder return addendum A for items whose forward records have no 26.
            // Its record number is 1, its BOFD routing is the item's return routing number and its
            // date is today; every other field is blank, and the truncation indicator is "N".
            X937Record32 r32 = new X937Record32()
            {
                // check detail addendum A record number
                ReturnAddendumARecordNumber = "1",
                // BOFD routing number
                BOFDRoutingNumber = _Item.ReturnRoutingNum,
                // BOFD business date
                BOFDBusinessDate = X9SQLField.ToYYYYMMDD(DateTime.Now),
                // sequence number
                BOFDItemSequenceNumber = "",
                // the rest of the information we have no way of knowing.
                // set it to a default..

                // depository account number
                BOFDDepositAccountNumber = "",
                // another unknown....
                BOFDDepositBranch = "",
                // payee name
                PayeeName = "",
                // truncation indicator
                TruncationIndicator = "N",
                // BOFD correction indicator
                BOFDCorrectionIndicator = "",
                // conversion indicator...
                BOFDConversionIndicator = "",
                // user field
                UserField = "",
                // other..
                Reserved = ""
            };



            return r32;

        }
        /// <summary>
        /// Converts a check detail addendum A to a return addendum A. The BOFD routing becomes the
        /// item's ReturnRoutingNum when Micr.IsValidRT accepts it, and otherwise stays as the 26's.
        /// Reserved is three spaces.
        /// </summary>
        public static X937Record32 Convert26To32(X937Record26 r26, ItemDetail _Item)
        {
            X937Record32 record = new X937Record32()
            {
                // check detail addendum A record number
                ReturnAddendumARecordNumber = r26.CheckDetailAddendumARecordNumber,


                BOFDRoutingNumber = (MelsaRia.Internal.Micr.IsValidRT(_Item.ReturnRoutingNum)) ? (_Item.ReturnRoutingNum) : (r26.BOFDRoutingNumber),
                // BOFD business date
                BOFDBusinessDate = X9SQLField.ToYYYYMMDD(r26.BOFDBusinessDate),
                BOFDItemSequenceNumber = r26.BOFDItemSequenceNumber,

                // depository account number
                BOFDDepositAccountNumber = r26.BOFDDepositAccountNumber,
                // BOFD deposit branch
                BOFDDepositBranch = r26.BOFDDepositBranch,
                // payee name
                PayeeName = r26.PayeeName,
                // truncation indicator
                TruncationIndicator = r26.TruncationIndicator,
                // BOFD correction indicator
                BOFDCorrectionIndicator = r26.BOFDCorrectionIndicator,
                // conversion indicator...
                BOFDConversionIndicator = r26.BOFDConversionIndicator,
                // user field
                UserField = r26.UserField,
                // other field
                Reserved = "   "
            };
            return record;
        }

        //
        // Convert a 28 to a 35 record...
        //
        public static X937Record35 Convert28To35(X937Record28 r28, ItemDetail _Item)
        {
            // Copies the endorsement fields one to one. For internal endorsements, the temporary
            // fields set below are read later by Insert35Records when it adds the final 35.
            X937Record35 record = new X937Record35();
            record.ReturnAddendumDRecordNumber = r28.CheckDetailAddendumCRecordNumber;
            record.EndorsingBankRoutingNumber = r28.EndorsingBankRoutingNumber;
            record.EndorsingBankEndorsementDate = r28.EndorsingBankEndorsementDate;
            record.EndorsingBankItemSequenceNumber = r28.EndorsingBankItemSequenceNumber;
            record.TruncationIndicator = r28.TruncationIndicator;
            record.EndorsingBankConversionIndicator = r28.EndorsingBankConversionIndicator;
            record.EndorsingBankCorrectionIndicator = r28.EndorsingBankCorrectionIndicator;
            record.ReturnReason = r28.ReturnReason;

            // internal endorsements carry this item's return reason and routing..
            if (r28.IsInternal)
            {
                record.TempReturnReason = _Item.ReturnReasonChar;
                record.TempRoutingNum = _Item.ReturnRoutingNum;
            }

            record.UserField = r28.UserField;
            record.Reserved = r28.Reserved;
            return record;
        }

        /// <summary>
        /// Builds the file header. Routing numbers, names, creation date and time come from the
        /// export options, and the standard level, test indicator, resend indicator and file id
        /// modifier are fixed values.
        /// </summary>
        internal static X937Record01 Generate01(String _DBConnection, ExportOptions _ExportOptions)
        {
            // The constructor takes the file name root, completed folder, encoding and byte order
            // from the options, plus an empty string.
            X937Record01 record = new X937Record01(_ExportOptions.FileNameRoot, _ExportOptions.CompletedFolder, _ExportOptions.FileEncodingType, _ExportOptions.ByteOrderType, "")
            {
                DBConnectionString = _DBConnection,
                RecordType = "01",
                StandardLevel = "03",
                TestFileIndicator = "P",
                ImmediateDestinationRoutingNumber = _ExportOptions.DestinationRoutingNum,
                ImmediateOriginRoutingNumber = _ExportOptions.OriginRoutingNum,
                FileCreationDate = _ExportOptions.CreateDateString,
                FileCreationTime = _ExportOptions.CreateTimeString,
                ResendIndicator = "N",
                ImmediateDestinationName = _ExportOptions.DestinationName,
                ImmediateOriginName = _ExportOptions.OriginName,
                FileIDModifier = "1",
                CountryCode = "  ",
                UserField = "",
                CompanionDocIndicator = "1",
                IsIncoming = "0",
                ChannelID = 1
            };

            return record;
        }

        /// <summary>
        /// Builds the cash letter header with the export's creation date as both business and
        /// creation date. Documentation type is "G" and the work type is "C"; the returns indicator
        /// depends on isReturn.
        /// </summary>
        public static X937Record10 Generate10(String _DBConnection, ExportOptions _ExportOptions, bool isReturn = true)
        {
            X937Record10 record = new X937Record10();
            record.RecordType = "10";
            record.DBConnectionString = _DBConnection;
            record.CollectionTypeIndicator = _ExportOptions.CollectionTypeIndicator;
            record.DestinationRoutingNumber = _ExportOptions.DestinationRoutingNum;
            record.ECEInstitutionRoutingNumber = _ExportOptions.OriginRoutingNum;
            record.CashLetterBusinessDate = _ExportOptions.CreateDateString;
            record.CashLetterCreationDate = _ExportOptions.CreateDateString;
            record.CashLetterCreationTime = _ExportOptions.CreateTimeString;
            record.CashLetterRecordTypeIndicator = "I";
            record.CashLetterDocumentationTypeIndicator = "G";
            record.CashLetterID = null;
            record.OriginatorContactName = "";
            record.OriginatorContactPhoneNumber = "";
            record.FedWorkType = "C";

            // The return and return-to-forward builds both pass true; the copy path passes its own
            // isReturn flag.
            if (isReturn)
            {
                record.ReturnsIndicator = "R";
            }
            else
            {
                record.ReturnsIndicator = "";
            }
            record.UserField = "";
            record.Reserved = "";

            return record;
        }
        /// <summary>
        /// Builds a bundle header. strReturnRoutingNum becomes the destination routing number, and
        /// the return location is the options' destination routing. The bundle sequence number
        /// comes from a BundleSeqGenerator whose ID is set to nBundleCounter, so bundles 1, 2 and 3
        /// in a file get consecutive generator inputs.
        /// </summary>
        public static X937Record20 Generate20(String _DBConnection, ExportOptions _ExportOptions, int nBundleCounter, string strReturnRoutingNum)
        {

            X937Record20 record = new X937Record20()
            {
                DBConnectionString = _DBConnection,
                RecordType = "20",
                CollectionTypeIndicator = _ExportOptions.CollectionTypeIndicator,
                DestinationRoutingNumber = strReturnRoutingNum,
                ECEInstitutionRoutingNumber = _ExportOptions.OriginRoutingNum,
                BundleBusinessDate = _ExportOptions.CreateDateString,
                BundleCreationDate = _ExportOptions.CreateDateString,
                CycleNumber = "",
                ReturnLocationRoutingNumber = _ExportOptions.DestinationRoutingNum,
                UserField = "",
                Reserved = ""
            };
            // The generator is created fresh for each bundle; only the counter passed in tells
            // bundles apart.
            BundleSeqGenerator gen = new BundleSeqGenerator();
            gen.ID = nBundleCounter;
            record.BundleSequenceNumber = gen.GenerateID();
            record.BundleID = "";
            return record;
        }
        /// <summary>
        /// Returns a bundle control with no totals set; the build methods fill them by running
        /// X9File.RecalcControlRecords over the finished list.
        /// </summary>
        public static X937Record70 Generate70(String _DBConnection, ExportOptions _ExportOptions)
        {
            return new X937Record70()
            {
                DBConnectionString = _DBConnection,
                RecordType = "70",
                UserField = "",
                Reserved = ""
            };
        }

        /// <summary>
        /// A cash letter control whose totals are likewise left for RecalcControlRecords.
        /// </summary>
        public static X937Record90 Generate90(String _DBConnection, ExportOptions _ExportOptions)
        {

            return new X937Record90()
            {
                DBConnectionString = _DBConnection,
                RecordType = "90",

                ECEInstitutionName = "",
                Reserved = ""
            };
        }

        /// <summary>
        /// A file control with blank contact fields; its counts also come from
        /// RecalcControlRecords.
        /// </summary>
        public static X937Record99 Generate99(String _DBConnection, ExportOptions _ExportOptions)
        {
            return new X937Record99()
            {
                DBConnectionString = _DBConnection,
                RecordType = "99",

                ImmediateOriginContactName = "",
                ImmediateOriginContactPhoneNumber = "",
                Reserved = ""
            };
        }

       

        // -------------------

        private static BaseRecord ConvertRecordToReturned(BaseRecord rForward, ItemDetail _Item, ExportOptions _ExportOptions)
        {
            // Mirror of ConvertRecordToForward: 25→31, 26→32 and 28→35 become new objects, while
            // 50, 52, 27 and 54 are reused in place with IDs reset to -1. Any other type throws.
            BaseRecord record = null;
            switch (rForward.Type)
            {
                // The item is passed along so the 31 can take its return reason, catalyst code and
                // status.
                case X937RecordType.X937Record25:
                    record = Convert25To31((X937Record25)rForward, _Item);
                    break;
                case X937RecordType.X937Record26:
                    record = Convert26To32((X937Record26)rForward, _Item);
                    break;
                case X937RecordType.X937Record28:
                    record = Convert28To35((X937Record28)rForward, _Item);
                    break;
                case X937RecordType.X937Record50:
                    {
                        X937Record50 r = (X937Record50)rForward;
                        r.ItemID = null;
                        r.ReturnItemID = null;
                        record = r;
                    }
                    record.ID = -1;
                    record.ForeignKeyID = -1;
                    record.ForeignKeyID2 = -1;
                    break;
                case X937RecordType.X937Record52:
                    {
                        X937Record52 r = (X937Record52)rForward;
                        r.CycleNumber = " ";
                        r.ECEInstitutionRoutingNumber = _ExportOptions.OriginRoutingNum;
                        r.BundleBusinessDate = _ExportOptions.CreateDateString;
                        record = r;
                    }
                    record.ID = -1;
                    record.ForeignKeyID = -1;
                    record.ForeignKeyID2 = -1;
                    break;
                case X937RecordType.X937Record27:
                case X937RecordType.X937Record54:

                    record = rForward;
                    record.ID = -1;
                    record.ForeignKeyID = -1;
                    record.ForeignKeyID2 = -1;
                    break;


                default:
                    throw new Exception(string.Format("{0} is not a valid item record", rForward.Type));
            }

            // Guards against a null result before the caller adds it to the output list.
            if (record == null)
                throw new Exception("Return record is null for " + rForward.Type.ToString());
            return record;
        }

        /// <summary>
        /// Produces one item's return records. An item with a positive ReturnItemID is loaded from
        /// its stored return and passed through with fixed-up 31s. Otherwise its forward records
        /// are converted one by one, a 33 is added after each 25 when the item has an aux on-us,
        /// and a placeholder 32 is added when no 26 was present.
        /// </summary>
        private static List<BaseRecord> GetAsReturnItems(ItemDetail _Item, string _DBConnection, ExportOptions _ExportOptions, ref int nInvalidItems)
        {
            
            List<BaseRecord> arRecords = new List<BaseRecord>(); // returned
            List<BaseRecord> arForwardRecords = new List<BaseRecord>(); // temp
            FileStream fsForward = null;
            try
            {


                // Throws only when both ids are not positive; a comparison against a null id
                // counts as false.
                if (_Item.ItemID <= 0 && _Item.ReturnItemID <= 0)
                {
                    throw new Exception(string.Format("Item does not have an id. Amount:{0} OnUs:{1}", _Item.ItemAmount, _Item.OnUs));
                }
                // Unlike the other loaders, the file is opened here without first checking that
                // FullFileName exists.
                fsForward = X9File.OpenForRead(_Item.FullFileName);


                // An item with both ids loads only its return records. The early return below then
                // passes them through unconverted.
                if (_Item.ReturnItemID > 0)
                    ItemHelper.GetReturnItemRecords((int)_Item.ReturnItemID.Value, -1, arForwardRecords, fsForward,true, _DBConnection);
                
                // Runs only for items that have a forward id but no return id.
                if (_Item.ItemID > 0 && !(_Item.ReturnItemID > 0))
                {
                    ItemHelper.GetItemRecords((int)_Item.ItemID, -1, arForwardRecords, fsForward, false, false, true, _ExportOptions.RemoveRecord68s, _DBConnection);
                }

                // if this is already a return..
                if (_Item.ReturnItemID > 0)
                {
                    // Stored return records are only detached (IDs -1) and their 31s updated with
                    // the item's file id, Returned status and vendor identifier; no 32 or 33 is
                    // added.
                    foreach (var r in arForwardRecords)
                    {
                        r.ID = -1;
                        r.ID = -1;
                        r.ForeignKeyID = -1;
                        r.ForeignKeyID2 = -1;
                        if (r.Type == X937RecordType.X937Record31)
                        {
                            X937Record31 r31 = (X937Record31)r;
                            r31.ImageFileID = _Item.FileID.ToString();
                            r31.ItemStatus = EItemStatus.Returned;
                            r31.VendorIdentifier = _Item.VendorIdentifier;
                        }
                        arRecords.Add(r);
                    }
                    return arRecords;
                }

                try
                {
                    // Converted records keep their forward order; each 25 becomes the 31 at the
                    // same position.
                    foreach (var r in arForwardRecords)
                    {
                        // covnert to a return item.. 
                        arRecords.Add(ConvertRecordToReturned(r, _Item,_ExportOptions));

                        // The 33 is added directly after the 31 made from its 25, before any
                        // converted 32.
                        if (r.Type == X937RecordType.X937Record25 && !string.IsNullOrEmpty(_Item.AuxOnUs))
                        {
                            arRecords.Add(Create33(_Item));
                        }
                    }
                }
                catch (Exception ex)
                {
                    throw new Exception("Error converting forward item to a return item. " + ex.Message);
                }
                try
                {
                    // do we need to create a 32 record?
                    bool bNeedsR32 = false;

                    // Scans the converted list for any 32; one is enough to skip the placeholder.
                    foreach (BaseRecord r in arRecords) {
                        if (r.Type == X937RecordType.X937Record32)
                        {
                            bNeedsR32 = true;
                            break;
                        }
                    }
                    // Index 1 is right after the first converted record, the 31 from the item's
                    // 25. For example, [31, 33, 50] becomes [31, 32, 33, 50]. The count check
                    // keeps Insert(1) off an empty list.
                    if (!bNeedsR32 && arForwardRecords.Count > 0) {
                        // put it in spot 1..
                        arRecords.Insert(1, Create32(_Item));
                    }
                    
                }
                catch (Exception ex)
                {
                    throw new Exception("Error creating 32 record for return file. " + ex.Message);
                }



            }
            finally
            {
                if (fsForward != null)
                {
                    fsForward.Close();
                    fsForward.Dispose();
                }
            }

            return arRecords;
        }
    }
}
