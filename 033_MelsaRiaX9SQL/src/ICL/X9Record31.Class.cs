// X9SQL.ICL.X937Record31 (A data representation of an X9 record type 31)
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Xml.Serialization;

using MelsaRia.X9SQL.Export;
using MelsaRia.X9SQL.Utils;
using MelsaRia.Tools.Extensions;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.ICL
{
    /// <summary>
    /// Holds a type 31 return record as 42 field slots and 23 extra parameter slots, matched by
    /// index to the static m_arFields and m_arMiscParams tables; Parse fills the slots from the raw
    /// bytes and splits OnUs, and PreSave, run by every Save, derives account, check, index,
    /// routing and ReturnRef values just before base.Save writes them.
    /// </summary>
    public class X937Record31 : BaseRecord
    {

        #region "Overrides"

        #region overrides

        public X937Record31(X937Record31 from)
            : base(from)
        {
        }

        public X937Record31()
        {
            IsPaper = false;
            // m_arFields is static, so these IsOut flags are set on descriptors shared by every
            // instance; the slots marked are 34, 24, 25, 27, 36, 37 and 40 (ItemCategoryID,
            // ItemStatus, IngestedItemStatus, MatchType, MatchItemID, MatchReturnID and
            // IsDuplicate).
            m_arFields[34].IsOut = true;
            m_arFields[24].IsOut = true;
            m_arFields[25].IsOut = true;
            m_arFields[27].IsOut = true;
            m_arFields[36].IsOut = true;
            m_arFields[37].IsOut = true;
            m_arFields[40].IsOut = true;
            // Starts AuxilliaryOnUs as an empty string, so PreSave passes a non-null value to
            // GetAccountAndCheckNum when nothing else sets it.
            AuxilliaryOnUs = "";
            // This character becomes the 7th character of a composed ReturnRef, between the
            // 6-character date and the 8-character sequence number.
            ReturnFileInputType = '0';
            ReturnStatus = EReturnClearingStatus.Unknown;
        }

        public override string RecordTypeString
        {
            get { return "31"; }
        }

        public override string TableName
        {
            get { return "_X937_31_ReturnItem"; }
        }

        public override string TableID
        {
            // Empty here, whereas type 28 names an ID column.
            get { return ""; }
        }

        public override bool AllowLateParse { get { return false; } }

        /// <summary>
        /// 42 slots, matching FieldCount and the 42 entries of m_arFields.
        /// </summary>
        private string[] m_arFieldData = new string[42];

        /// <summary>
        /// 23 slots, matched by index to the 23 entries of m_arMiscParams (misc0 to misc22).
        /// </summary>
        private string[] m_arMiscData = new string[23];

        internal override X9SQLField[] Fields
        {
            get { return m_arFields; }
        }

        internal override X9SQLField[] MiscParams
        {
            get { return m_arMiscParams; }
        }

        internal override string[] FieldData
        {
            get { return m_arFieldData; }
        }

        internal override string[] MiscData
        {
            get { return m_arMiscData; }
        }

        #endregion overrides

        #region extension data

        /// <summary>
        /// When true, PreSave skips building ReturnRef from the cash letter date and sequence
        /// number.
        /// </summary>
        public bool IsPaper { get; set; }

        public string AccountNum32 { get; set; }

        // 'converted' bank info in misc vars
        public string BankDate35 { get; set; }
        public string SequenceNum35 { get; set; }
        public string RoutingNum35 { get; set; }

        /// <summary>
        /// PreSave sends this raw as misc7 and, reduced to digits and cut with Left(18), as misc8;
        /// a null or empty hash sends "0" for misc8.
        /// </summary>
        public string ImageDataHash52 { get; set; }

        /// <summary>
        /// PreSave passes this together with OnUs to GetAccountAndCheckNum to derive AccountNum and
        /// CheckNum.
        /// </summary>
        public string AuxilliaryOnUs { get; set; }

        // 'converted' bank info in misc vars
        public string BankDate32 { get; set; }
        public string SequenceNum32 { get; set; }
        public string RoutingNum32 { get; set; }

        public EReturnClearingStatus ReturnStatus { get; set; }

        public string FirstBankDate32 { get; set; }
        public string FirstSequenceNum32 { get; set; }
        public string FirstBankDate35 { get; set; }
        public string FirstSequenceNum35 { get; set; }

        /// <summary>
        /// Used only by PreSave to build ReturnRef; an empty value skips that step.
        /// </summary>
        public string CashLetterBusinessDate { get; set; }
        public char ReturnFileInputType { get; set; }

        #endregion extension data bookmark

        #region Fields
        // these should be used to easily access recordset projections, i.e.
        //  arf.doact(arf("Some Item (Meh)"),args) situations

        public string BundleID
        {
            // Read-only view of slot 0, the @BundleID BigInt, which has no width in the
            // fixed-width record.
            get { return m_arFieldData[0]; }
        }

        public string ImageFileID
        {
            get { return m_arFieldData[21]; }
            set { m_arFieldData[21] = value; }
        }

        public string RecordType
        {
            get { return m_arFieldData[1]; }
            set { m_arFieldData[1] = value; }
        }

        public string PayorBankRoutingNumber
        {
            get { return m_arFieldData[2]; }
            set { m_arFieldData[2] = value; }
        }

        public string PayorBankRoutingNumberCheckDigit
        {
            get { return m_arFieldData[3]; }
            set { m_arFieldData[3] = value; }
        }

        public string OnUs
        {
            get { return m_arFieldData[4]; }
            set { m_arFieldData[4] = value; }
        }

        /// <summary>
        /// AccountNum (slot 22) and CheckNum (slot 23) are overwritten by PreSave from OnUs and
        /// AuxilliaryOnUs, so values set here do not survive a save.
        /// </summary>
        public string AccountNum
        {
            get { return m_arFieldData[22]; }
            set { m_arFieldData[22] = value; }
        }

        public string CheckNum
        {
            get { return m_arFieldData[23]; }
            set { m_arFieldData[23] = value; }
        }

        public string ItemAmount
        {
            get { return m_arFieldData[5]; }
            set { m_arFieldData[5] = value; }
        }

        public EItemStatus ItemStatus
        {
            get
            {
                try
                {
                    // Any exception from ToInteger on slot 24 (blank or non-numeric text, for
                    // example) falls back to Presented instead of reaching the caller.
                    return (EItemStatus)m_arFieldData[24].ToInteger();
                }
                catch
                {
                    return EItemStatus.Presented;
                }
            }
            set
            {
                try
                {
                    m_arFieldData[24] = ((int)value).ToString();
                }
                catch
                {
                    m_arFieldData[24] = "0";
                }
            }
        }

        public EItemStatus IngestedItemStatus
        {
            get
            {
                try
                {
                    // Same fallback as ItemStatus, applied to slot 25.
                    return (EItemStatus)m_arFieldData[25].ToInteger();
                }
                catch
                {
                    return EItemStatus.Presented;
                }
            }
            set
            {
                try
                {
                    m_arFieldData[25] = ((int)value).ToString();
                }
                catch
                {
                    m_arFieldData[25] = "0";
                }
            }
        }

        public int? ItemCategoryID
        {
            get
            {
                try
                {
                    int icid = m_arFieldData[34].ToInteger();

                    // Zero and negative numbers are read back as null, so a stored "0" means no
                    // category.
                    return icid > 0 ? icid : (int?)null;
                }
                catch
                {
                    return null;
                }
            }
            set
            {
                try
                {
                    // Assigning null makes value.Value throw InvalidOperationException, which the
                    // catch turns into an empty slot 34; for example, ItemCategoryID = null stores
                    // "".
                    m_arFieldData[34] = value.Value.ToString();
                }
                catch
                {
                    m_arFieldData[34] = "";
                }
            }
        }

        public string ReturnReason
        {
            get { return m_arFieldData[6]; }
            set
            {
                // Null is stored as "" and anything else is upper-cased; PreSave upper-cases slot
                // 6 again, which also covers text written there directly by Parse.
                if (value == null)
                {
                    m_arFieldData[6] = "";
                }
                else
                {
                    m_arFieldData[6] = value.ToUpper();
                }

            }
        }

        public string ReturnCatalystReason
        {
            get { return m_arFieldData[41]; }
            set
            {
                // Null becomes "", but unlike ReturnReason the text is kept with its original
                // case.
                if (value == null)
                {
                    m_arFieldData[41] = "";
                }
                else
                {
                    m_arFieldData[41] = value;
                }
            }
        }

        public string ReturnRecordAddendumCount
        {
            get { return m_arFieldData[7]; }
            set { m_arFieldData[7] = value; }
        }

        public string ReturnDocumentationType
        {
            get { return m_arFieldData[8]; }
            set { m_arFieldData[8] = value; }
        }

        public string ForwardBundleDate
        {
            get { return m_arFieldData[9]; }
            set { m_arFieldData[9] = value; }
        }

        public string ECEInstitutionItemSequenceNumber
        {
            get { return m_arFieldData[10]; }
            set { m_arFieldData[10] = value; }
        }

        public string ExternalProcessingCode
        {
            get { return m_arFieldData[11]; }
            set { m_arFieldData[11] = value; }
        }

        public string ReturnNotificationIndicator
        {
            get { return m_arFieldData[12]; }
            set { m_arFieldData[12] = value; }
        }

        public string ReturnArchiveTypeIndicator
        {
            get { return m_arFieldData[13]; }
            set { m_arFieldData[13] = value; }
        }

        public string Reserved
        {
            get { return m_arFieldData[14]; }
            set { m_arFieldData[14] = value; }
        }

        /// <summary>
        /// OnUsField1 to OnUsField6 (slots 15 to 20) have no setters; only Parse fills them, from
        /// the pieces of OnUs.
        /// </summary>
        public string OnUsField1
        {
            get { return m_arFieldData[15]; }
        }

        public string OnUsField2
        {
            get { return m_arFieldData[16]; }
        }

        public string OnUsField3
        {
            get { return m_arFieldData[17]; }
        }

        public string OnUsField4
        {
            get { return m_arFieldData[18]; }
        }

        public string OnUsField5
        {
            get { return m_arFieldData[19]; }
        }

        public string OnUsField6
        {
            get { return m_arFieldData[20]; }
        }

        #region

        public int ItemChannelID
        {
            get
            {
                // Returns -1 when slot 39 is null or whitespace and -2 when parsing throws;
                // PreSave treats any result below 1, including both markers and 0, as unset.
                int chanID = -1;
                try
                {
                    string s = m_arFieldData[39];
                    if (!string.IsNullOrWhiteSpace(s))
                        chanID = s.ToInteger();
                }
                catch
                {
                    chanID = -2;
                }
                return chanID;
            }
            set
            {
                m_arFieldData[39] = value.ToString();
            }
        }

        #endregion
        #endregion

        public override X937RecordType Type
        {
            get { return X937RecordType.X937Record31; }
        }

        public override void Parse(byte[] buf, int length, Encoding enc)
        {
            // base.Parse must run first, since it fills slot 4 (OnUs) that the split below reads.
            base.Parse(buf, length, enc);

            // Now read out the parts of the OnUs field
            string[] arr = ParseOnUs(OnUs);
            // Each piece is trimmed into slots 15 to 20 in order; pieces past the sixth are
            // ignored, and if fewer than six come back the remaining slots keep their previous
            // values.
            for (int i = 0; i < arr.Length; i++)
            {
                string s = arr[i].Trim();
                switch (i)
                {
                    case 0:
                        m_arFieldData[15] = s;
                        break;
                    case 1:
                        m_arFieldData[16] = s;
                        break;
                    case 2:
                        m_arFieldData[17] = s;
                        break;
                    case 3:
                        m_arFieldData[18] = s;
                        break;
                    case 4:
                        m_arFieldData[19] = s;
                        break;
                    case 5:
                        m_arFieldData[20] = s;
                        break;
                    default:
                        continue;
                }
            }
        }

        /// <summary>
        /// Current prefab the field - this is called after Parse is called, this done so that if a specific processing Changers to the
        /// parameters must be done, this is the place to do that.
        /// </summary>
        internal override void PreSave()
        {
            string acct, chk;
            // Recomputes account and check numbers on every save, replacing whatever AccountNum
            // and CheckNum held.
            GetAccountAndCheckNum(OnUs, AuxilliaryOnUs, out acct, out chk);
            AccountNum = acct;
            CheckNum = chk;

            // Covers -1 (blank), -2 (unparseable) and 0, replacing them with the channel from
            // X9Settings for an empty sequence number.
            if (ItemChannelID < 1)
            {
                ItemChannelID = X9Settings.GetChannelIDWithSequenceNum("");
            }

            // Digits-only copies for the BigInt index parameters; the account number is cut to 18
            // characters, and 18 nines (about 1e18) stays below the BigInt maximum of about
            // 9.22e18.
            m_arMiscData[1] = RemoveNonNumericsForData(PayorBankRoutingNumber);
            m_arMiscData[2] = RemoveNonNumericsForData(AccountNum).Left(18);
            m_arMiscData[3] = RemoveNonNumericsForData(CheckNum);

            // The extension properties reach the database only through these copies, so changes
            // made after PreSave are not saved until PreSave runs again.
            m_arMiscData[4] = BankDate35;
            m_arMiscData[5] = SequenceNum35;
            m_arMiscData[6] = RoutingNum35;
            m_arMiscData[7] = ImageDataHash52;

            m_arMiscData[9] = BankDate32; //bankdate
            m_arMiscData[10] = SequenceNum32;
            m_arMiscData[11] = RoutingNum32;

            m_arMiscData[12] = FirstBankDate32;
            m_arMiscData[13] = FirstSequenceNum32;
            m_arMiscData[14] = FirstBankDate35;
            m_arMiscData[15] = FirstSequenceNum35;

            // @UnmatchedStatus always receives the fixed value 11, while @MatchedStatus comes from
            // the routing settings.
            m_arMiscData[16] = 11.ToString();

            m_arMiscData[17] = X9Settings.RoutingRules.UnmatchedItemCategoryID.ToString();
            // The sub-queue enum is sent as its integer value for the SmallInt @MatchedStatus
            // parameter.
            m_arMiscData[18] = ((int)X9Settings.RoutingRules.MatchedOnlySubQueue).ToString();
            m_arMiscData[19] = X9Settings.RoutingRules.MatchedOnlyItemCategoryID.ToString();

            // Load options become "1" or "0" for the three duplicate-check Bit parameters.
            m_arMiscData[20] = (LoadOptions.CheckForDuplicateItems) ? "1" : "0";
            m_arMiscData[21] = (LoadOptions.CheckForDuplicateMicr) ? "1" : "0";
            m_arMiscData[22] = (LoadOptions.CheckForDuplicateSeqNums) ? "1" : "0";


            string imgHash = "0";
            if (!string.IsNullOrEmpty(ImageDataHash52))
            {
                // Keeps only digits, then the first 18 characters, to fit the BigInt
                // @IXImageDataHash52 parameter.
                imgHash = ImageDataHash52.RemoveNonNumerics().Left(18);
            }

            m_arMiscData[8] = imgHash;

            // Filled only when still null, so a value set earlier through MatchWithItems is kept.
            if (m_arMiscData[0] == null)
            {
                m_arMiscData[0] = LoadOptions.VendorMode || X9Settings.BusinessQueuesAndRouting ? "1" : "0";
            }

            // The cached user ID is stamped into slot 33 on every save.
            m_arFieldData[33] = GetCachedUserID().ToString();

            m_arFieldData[35] = ((int)ReturnStatus).ToString();

            

            try
            {
                // ReturnRef is built only for non-paper items that have both a cash letter date
                // and a sequence number and whose ReturnRef still reads as 0 or less, so an
                // existing positive ReturnRef is never overwritten.
                if (!IsPaper && !string.IsNullOrEmpty(CashLetterBusinessDate) && !string.IsNullOrEmpty(ECEInstitutionItemSequenceNumber) && ReturnRef <= 0)
                {
                    // A value shorter than 6 characters is left-padded with '0', and a longer one
                    // keeps its last 6; for example, an 8-character date keeps its last 6
                    // characters, and sequence number "12345" becomes "00012345", giving 6+1+8 =
                    // 15 characters in all.
                    string strCashLetterBusinessDate = CashLetterBusinessDate.Length < 6 ? CashLetterBusinessDate.PadLeft(6, '0') : CashLetterBusinessDate.Right(6);

                    string strECEItemSequenceNumber = ECEInstitutionItemSequenceNumber.Length < 8 ? ECEInstitutionItemSequenceNumber.PadLeft(8, '0') : ECEInstitutionItemSequenceNumber.Right(8);
                    m_arFieldData[38] = strCashLetterBusinessDate + ReturnFileInputType + strECEItemSequenceNumber;
                }
            }
            catch(Exception ex)
            {
                throw new Exception("Error formatting ReturnRef", ex);
            }
            // Normalizes slot 9 in place before it is saved as the SmallDateTime
            // @ForwardBundleDate.
            ForwardBundleDate = ForceYYYYMMDD(ForwardBundleDate, true, false);

            // Repeats the ReturnReason rule for slot 6: null or empty becomes "", and other text
            // is upper-cased.
            m_arFieldData[6] = m_arFieldData[6].DefaultIfNullOrEmpty("").ToUpper();
        }

        public override bool Save()
        {
            // Passes null for both connection and transaction, so this path also runs PreSave
            // through the overload below.
            return Save(null, null);
        }

        /// <summary>
        /// This function will save the current record, using the prefab routines and the sqlServer supplied, otherwise defaults
        /// to the X9Sql.sqlServer object
        /// </summary>
        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        {
            // PreSave has to run first, because it fills the misc slots and derived field slots
            // that base.Save writes.
            PreSave();
            return base.Save(sqlConn, sqlTrans);
        }

        public override bool Valid(int idx)
        {
            // Every index is reported valid; this type does no per-field checking here.
            return true;
        }

        public override int FieldCount
        {
            // Must equal the 42 entries of m_arFields and the length of m_arFieldData.
            get { return 42; }
        }

        public long ReturnRef
        {
            get
            {
                long value = 0;
                try
                {
                    // Convert.ToInt64 returns 0 for a null string and throws for non-numeric or
                    // out-of-range text, which the catch also turns into 0; a 15-digit composed
                    // value always fits in a long.
                    value = Convert.ToInt64(m_arFieldData[38]);
                }
                catch (Exception)
                {
                    value = 0;
                }
                return value;
            }
            set
            {
                m_arFieldData[38] = value.ToString();
            }
        }

        public EMatchType? MatchType
        {
            get
            {
                // we use -1 explicit as null type
                int matchType = m_arFieldData[27].ToInteger(StringEx.EIntNull.NegOne);

                return matchType == -1 ? null : (EMatchType?)matchType;
            }
            set
            {
                // Null stores an empty string rather than "-1".
                string val = "";
                if (value.HasValue)
                    val = ((int)value.Value).ToString();
                m_arFieldData[27] = val;
            }
        }

        public string VendorIdentifier
        {
            get { return m_arFieldData[26]; }
            set { m_arFieldData[26] = value; }
        }

        public string FrontImageDataIndex
        {
            get { return m_arFieldData[28]; }
            set { m_arFieldData[28] = value; }
        }

        public string FrontImageDataLength
        {
            get { return m_arFieldData[29]; }
            set { m_arFieldData[29] = value; }
        }

        public string RearImageDataIndex
        {
            get { return m_arFieldData[30]; }
            set { m_arFieldData[30] = value; }
        }
        public string RearImageDataLength
        {
            get { return m_arFieldData[31]; }
            set { m_arFieldData[31] = value; }
        }

        public string PickListRef
        {
            get { return m_arFieldData[32]; }
            set { m_arFieldData[32] = value; }
        }

        /// <summary>
        /// Read-only view of slot 40, one of the slots the constructor marks IsOut.
        /// </summary>
        public string IsDuplicate { get { return m_arFieldData[40]; } }

        public bool MatchWithItems
        {
            get
            {
                // This fallback uses ReturnDepositMode, whereas the fallback PreSave stores in
                // misc0 uses X9Settings.BusinessQueuesAndRouting; once PreSave has run, misc0 is
                // no longer null.
                string dflt = LoadOptions.VendorMode || LoadOptions.ReturnDepositMode ? "1" : "0";

                return m_arMiscData[0].DefaultIfEmpty(dflt).IsTrue();
            }
            set
            {
                // A value set here survives PreSave, which fills misc0 only when it is null.
                m_arMiscData[0] = value ? "1" : "0";
            }
        }

        public static BaseRecord Default
        {
            get
            {
                // 80 bytes covers the whole fixed-width record, since the widths in m_arFields add
                // up to 80; bytes 0 and 1 carry the record type "31" and the other 78 are spaces.
                byte[] arr = new byte[80];
                arr[0] = (byte)'3';
                arr[1] = (byte)'1';
                for (int i = 2; i < 80; ++i)
                    arr[i] = (byte)' ';

                BaseRecord r = new X937Record31();
                // Parsing the blank buffer runs the same path as a real record, including the OnUs
                // split.
                r.Parse(arr, arr.Length, new ASCIIEncoding());
                // The result is flagged as generated and invalid, so callers can tell it apart
                // from a parsed input record.
                r.IsGenerated = true;
                r.IsValid = false;
                return r;
            }
        }

        /// <summary>
        /// The widths 2+8+1+20+10+1+2+1+8+15+1+1+1+9 add up to 80; entries built with false instead
        /// of a width take no bytes of the record and are filled from properties or by PreSave.
        /// </summary>
        private static X9SQLField[] m_arFields = new X9SQLField[]
        {
            new X9SQLField(false, "N", true, "@BundleID", SqlDbType.BigInt),
            new X9SQLField(2, "N", true, "Record Type", SqlDbType.VarChar),
            new X9SQLField(8, "N", true, "@RoutingNum", SqlDbType.VarChar),
            new X9SQLField(1, "NBSM", false, "@CheckDigit", SqlDbType.VarChar),
            new X9SQLField(20, "NBSMOS", false, "@OnUs", SqlDbType.VarChar),
            new X9SQLField(10, "N", true, "@ItemAmt", SqlDbType.Money),
            new X9SQLField(1, "AN", true, "@ReturnReason", SqlDbType.VarChar),
            new X9SQLField(2, "N", true, "@AddendumCount", SqlDbType.TinyInt),
            new X9SQLField(1, "AN", false, "@DocTypeIndicator", SqlDbType.VarChar),
            new X9SQLField(8, "N", false, "@ForwardBundleDate", SqlDbType.SmallDateTime),
            new X9SQLField(15, "NB", false, "@SequenceNum", SqlDbType.VarChar),
            new X9SQLField(1, "ANS", false, "@EPC", SqlDbType.VarChar),
            new X9SQLField(1, "N", false, "@NotifyIndicator", SqlDbType.VarChar),
            new X9SQLField(1, "AN", false, "@ArchiveTypeIndicator", SqlDbType.VarChar),
            new X9SQLField(9, "B", true, "@Reserved", SqlDbType.VarChar),

            new X9SQLField(false, "N", true, "@OnUsField1", SqlDbType.VarChar),
            new X9SQLField(false, "N", true, "@OnUsField2", SqlDbType.VarChar),
            new X9SQLField(false, "N", true, "@OnUsField3", SqlDbType.VarChar),
            new X9SQLField(false, "N", true, "@OnUsField4", SqlDbType.VarChar),
            new X9SQLField(false, "N", true, "@OnUsField5", SqlDbType.VarChar),
            new X9SQLField(false, "N", true, "@OnUsField6", SqlDbType.VarChar),
            new X9SQLField(false, "N", true, "@ImageFileID", SqlDbType.BigInt),
            new X9SQLField(false, "N", true, "@AccountNum", SqlDbType.VarChar),
            new X9SQLField(false, "N", true, "@CheckNum", SqlDbType.VarChar),
            new X9SQLField(false, "N", true, "@ItemStatus", SqlDbType.TinyInt),
            new X9SQLField(false, "N", true, "@IngestedItemStatus", SqlDbType.TinyInt),
            new X9SQLField(false, "N", true, "@VendorIdentifier", SqlDbType.VarChar),
            new X9SQLField(false, "N", true, "@MatchType", SqlDbType.TinyInt),
            new X9SQLField(false, "N", true, "@FrontImageDataIndex", SqlDbType.BigInt),
            new X9SQLField(false, "N", true, "@FrontImageDataLength", SqlDbType.Int),
            new X9SQLField(false, "N", true, "@RearImageDataIndex", SqlDbType.BigInt),
            new X9SQLField(false, "N", true, "@RearImageDataLength", SqlDbType.Int),
            new X9SQLField(false, "N", true, "@PickListRef", SqlDbType.BigInt),
            new X9SQLField(false, "N", true, "@UserID", SqlDbType.Int),
            new X9SQLField(false, "N", false, "@ItemCategoryID", SqlDbType.Int),
            new X9SQLField(false, "N", false, "@ReturnStatus", SqlDbType.TinyInt),
            new X9SQLField(false, "N", false, "@MatchItemID", SqlDbType.BigInt),
            new X9SQLField(false, "N", false, "@MatchReturnID", SqlDbType.BigInt),
            new X9SQLField(false, "N", false, "@ReturnRef", SqlDbType.BigInt),
            new X9SQLField(false, "N", false, "@ItemChannelID", SqlDbType.Int),
            new X9SQLField(false, "N", true, "@IsDuplicate", SqlDbType.Bit),
            new X9SQLField(false, "AN", true, "@ReturnCatalystReason", SqlDbType.VarChar)
        };

        private static X9SQLField[] m_arMiscParams = new X9SQLField[]
        {
            new X9SQLField(false, "PARAM", true, "@MatchWithItems", SqlDbType.Bit),//misc0
            new X9SQLField(false, "PARAM", true, "@IXRoutingNum31", SqlDbType.BigInt),//misc1
            new X9SQLField(false, "PARAM", true, "@IXAccountNum31", SqlDbType.BigInt),//misc2
            new X9SQLField(false, "PARAM", true, "@IXCheckNum31", SqlDbType.BigInt),//misc3
            new X9SQLField(false, "PARAM", false, "@BankDate35", SqlDbType.SmallDateTime),//misc4
            new X9SQLField(15, "PARAM", false, "@SequenceNum35", SqlDbType.VarChar),//misc5
            new X9SQLField(9, "PARAM", false, "@RoutingNum35", SqlDbType.VarChar),//misc6
            new X9SQLField(false, "PARAM", true, "@ImageDataHash52", SqlDbType.VarChar),
            new X9SQLField(false, "PARAM", true, "@IXImageDataHash52", SqlDbType.BigInt),//misc8
            new X9SQLField(false, "PARAM", false, "@BankDate32", SqlDbType.SmallDateTime),//misc9
            new X9SQLField(15, "PARAM", false, "@SequenceNum32", SqlDbType.VarChar),//misc10
            new X9SQLField(9, "PARAM", false, "@RoutingNum32", SqlDbType.VarChar),//misc11
            new X9SQLField(false, "PARAM", false, "@FirstBankDate32", SqlDbType.SmallDateTime),//misc12
            new X9SQLField(15, "PARAM", false, "@FirstSequenceNum32", SqlDbType.VarChar),//misc13
            new X9SQLField(false, "PARAM", false, "@FirstBankDate35", SqlDbType.SmallDateTime),//misc14
            new X9SQLField(15, "PARAM", false, "@FirstSequenceNum35", SqlDbType.VarChar),//misc15
            new X9SQLField(false, "PARAM", true,  "@UnmatchedStatus", SqlDbType.SmallInt),//misc16
            new X9SQLField(false, "PARAM", true,  "@UnmatchedCategoryID", SqlDbType.Int),//misc17
            new X9SQLField(false, "PARAM", true,  "@MatchedStatus", SqlDbType.SmallInt),//misc18
            new X9SQLField(false, "PARAM", true,  "@MatchedCategoryID", SqlDbType.Int),//misc19
            new X9SQLField(false, "PARAM", true, "@CheckForDuplicateItems", SqlDbType.Bit),//misc20
            new X9SQLField(false, "PARAM", true, "@CheckForDuplicateMicr", SqlDbType.Bit),//misc21
            new X9SQLField(false, "PARAM", true, "@CheckForDuplicateSeqNums", SqlDbType.Bit),//misc22
        };

        #endregion overrides
    }
}
