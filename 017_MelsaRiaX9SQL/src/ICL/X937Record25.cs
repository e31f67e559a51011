/*
 * Holds one item (type 25) record as an array of strings indexed by the Field enum. A parallel
 * static table of column definitions is used by the base record type to parse the record and save
 * it to _X937_25_Item. Parse runs the base parse, then splits the on-us text into up to six parts.
 * Before each save, PreSave copies load options and settings into a second array of extra
 * parameters. It also derives digit-only index values, account and check numbers, and the current
 * user ID. Default builds a blank placeholder record of this type.
 */
using System;
using System.Linq;
using System.Web;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Data.SqlClient;
using MelsaRia.Ax9Lib;
using MelsaRia.COTSNet;
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.ICL
{
    // Record 25
    public class X937Record25 : BaseRecord
    {
        /// <summary>
        /// Each position in this enum indexes both m_arFields and m_arFieldData, so all three must
        /// stay in the same order. size (43) is the array length and the FieldCount. A new field
        /// needs an enum entry and an X9SQLField at the same position.
        /// </summary>
        enum Field
        {
            BundleID,
            RecordType,
            AuxilliaryOnUs,
            ExternalProcessingCode,
            PayorBankRoutingNumber,
            PayorBankRoutingNumberCheckDigit,
            OnUs,
            ItemAmount,
            ECEInstitutionItemSequenceNumber,
            DocumentationTypeIndicator,
            ReturnAcceptanceIndicator,
            MICRValidIndicator,
            BOFDIndicator,
            CheckDetailRecordAddendumCount,
            CorrectionIndicator,
            ArchiveTypeIndicator,
            OnUsField1,
            OnUsField2,
            OnUsField3,
            OnUsField4,
            OnUsField5,
            OnUsField6,
            IngestedAsDuplicate,
            IsMicrDuplicate,
            IsImageDuplicate,
            IXRoutingNum,
            IXOnUs,
            IXAuxOnUs,
            AccountNum,
            CheckNum,
            IXAccountNum,
            IXCheckNum,
            FrontImageDataIndex,
            FrontImageDataLength,
            RearImageDataIndex,
            RearImageDataLength,
            PickListRef,
            UserID,
            ItemCategoryID,
            ItemChannelID,
            ImageFileID,
            ItemStatus,
            IngestedItemStatus,
            size
        }

        /// <summary>
        /// Indexes m_arMiscParams and m_arMiscData in the same way. Its eight entries match the
        /// eight parameters declared below, and PreSave fills every one of them.
        /// </summary>
        enum MiscID
        {
            OP_CheckForDuplicateItems,
            OP_IfAuxIsNullUseRTandOnUsOnly,
            OP_DuplicateStartDate,
            OP_CheckForDuplicateMicr,
            OP_CheckForDuplicateSeqNums,
            BankDate28,
            SequenceNum28,
            SystemMode,
            size
        }

        public override string RecordTypeString { get { return "25"; } }
        public override string TableName { get { return "_X937_25_Item"; } }
        public override string TableID { get { return "ItemID"; } }
        /// <summary>
        /// Returns true, where the 70, 90 and 99 records return false. It goes together with the
        /// LateParse flags the constructor sets on m_arFields.
        /// </summary>
        public override bool AllowLateParse { get { return true; } }

        /// <summary>
        /// Extra parameters sent with the record that are not table columns (IsColumn false).
        /// Unlike m_arFields, this array belongs to each instance. Every entry except BankDate28
        /// and SequenceNum28 is marked LocalParam.
        /// </summary>
        private X9SQLField[] m_arMiscParams = {
                    new X9SQLField {  MyDbType = System.Data.SqlDbType.Bit,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@CheckForDuplicateItems",
                                Type = "PARAM",
                                IsColumn = false},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Bit,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@IgnoreAuxIfNull",
                                Type = "PARAM",
                                IsColumn = false},
              new X9SQLField {  MyDbType = System.Data.SqlDbType.SmallDateTime,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@DuplicateStartDate",
                                Type = "PARAM",
                                IsColumn = false},
              new X9SQLField {  MyDbType = System.Data.SqlDbType.Bit,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@CheckForDuplicateMicr",
                                Type = "PARAM",
                                IsColumn = false},
               new X9SQLField {  MyDbType = System.Data.SqlDbType.Bit,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@CheckForDuplicateSeqNums",
                                Type = "PARAM",
                                IsColumn = false},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.SmallDateTime,
                                MaxLen = 0,
                                LocalName = "@BankDate28",
                                Type = "PARAM",
                                IsColumn = false},
              new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 15,
                                LocalName = "@SequenceNum28",
                                Type = "PARAM",
                                IsColumn = false},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.TinyInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@SystemMode",
                                Type = "PARAM",
                                IsColumn = false},
            };

        /// <summary>
        /// Static, so every instance shares this one array. The MaxLen values from RecordType
        /// through ArchiveTypeIndicator add up to 80 (2+15+1+8+1+20+10+15+1+1+1+1+2+1+1), the
        /// length of the buffer Default builds. BundleID and every entry after ArchiveTypeIndicator
        /// have MaxLen 0.
        /// </summary>
        private static X9SQLField[] m_arFields = {
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@BundleID",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 2,
                                LocalName = "Record Type",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 15,
                                LocalName = "@AuxOnUs",
                                Type = "NBSM",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 1,
                                LocalName = "@EPC",
                                Type = "ANS",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 8,
                                LocalName = "@RoutingNum",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 1,
                                LocalName = "@CheckDigit",
                                Type = "NBSM",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 20,
                                LocalName = "@OnUs",
                                Type = "NBSMOS",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Money,
                                LocalParam = true,
                                MaxLen = 10,
                                LocalName = "@ItemAmt",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 15,
                                LocalName = "@SequenceNum",
                                Type = "NB",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 1,
                                LocalName = "@DocTypeIndicator",
                                Type = "AN",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 1,
                                LocalName = "@ReturnAcceptIndicator",
                                Type = "AN",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 1,
                                LocalName = "@MICRValidIndicator",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 1,
                                LocalName = "@BOFDIndicator",
                                Type = "A",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.TinyInt,
                                LocalParam = true,
                                MaxLen = 2,
                                LocalName = "@RecAddendumCount",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 1,
                                LocalName = "@CorrectionIndicator",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                MaxLen = 1,
                                LocalName = "@ArchiveTypeIndicator",
                                Type = "AN",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@OnUsField1",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@OnUsField2",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@OnUsField3",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@OnUsField4",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@OnUsField5",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@OnUsField6",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Bit,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@IngestedAsDuplicate",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Bit,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@IsMicrDuplicate",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Bit,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@IsImageDuplicate",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@IXRoutingNum",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@IXOnUs",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@IXAuxOnUs",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@AccountNum",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.VarChar,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@CheckNum",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@IXAccountNum",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@IXCheckNum",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@FrontImageDataIndex",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@FrontImageDataLength",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@RearImageDataIndex",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@RearImageDataLength",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@PickListRef",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                LocalParam = true,
                                MaxLen = 0,
                                LocalName = "@UserID",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                MaxLen = 0,
                                LocalName = "@ItemCategoryID",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.Int,
                                MaxLen = 0,
                                LocalName = "@ItemChannelID",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.BigInt,
                                MaxLen = 0,
                                LocalName = "@ImageFileID",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.TinyInt,
                                MaxLen = 0,
                                LocalName = "@ItemStatus",
                                Type = "N",
                                IsColumn = true},
                new X9SQLField {  MyDbType = System.Data.SqlDbType.TinyInt,
                                MaxLen = 0,
                                LocalName = "@IngestedItemStatus",
                                Type = "N",
                                IsColumn = true},
        };

        /// <summary>
        /// Current field values, one string per Field entry. On a fresh record every slot is null.
        /// </summary>
        private string[] m_arFieldData = new string[(int)Field.size];
        /// <summary>
        /// Values for m_arMiscParams, matched by index. PreSave fills them just before each save.
        /// </summary>
        private string[] m_arMiscData = new string[(int)MiscID.size];

        /// <summary>
        /// Copies BankDate28 and SequenceNum28, which are auto-properties outside the field arrays.
        /// The IsOut and LateParse flags need no copying because they live on the static
        /// m_arFields. They were already set by the parameterless constructor, which any chain of
        /// copies must start from.
        /// </summary>
        public X937Record25(X937Record25 from) : base(from)
        {
            BankDate28 = from.BankDate28;
            SequenceNum28 = from.SequenceNum28;
        }

        public X937Record25()
        {
            // Because m_arFields is static, these flags land on the array shared by all instances,
            // and each construction sets the same values again. IsMicrDuplicate and
            // IngestedAsDuplicate are the only fields marked IsOut.
            m_arFields[(int)Field.IsMicrDuplicate].IsOut = true;
            m_arFields[(int)Field.IngestedAsDuplicate].IsOut = true;

            // auto parse-on-save list
            m_arFields[(int)Field.AuxilliaryOnUs].LateParse = true;
            m_arFields[(int)Field.ExternalProcessingCode].LateParse = true;
            m_arFields[(int)Field.PayorBankRoutingNumber].LateParse = true;
            m_arFields[(int)Field.PayorBankRoutingNumberCheckDigit].LateParse = true;
            m_arFields[(int)Field.OnUs].LateParse = true;
            m_arFields[(int)Field.ItemAmount].LateParse = true;
            m_arFields[(int)Field.ECEInstitutionItemSequenceNumber].LateParse = true;
            m_arFields[(int)Field.DocumentationTypeIndicator].LateParse = true;
            m_arFields[(int)Field.ReturnAcceptanceIndicator].LateParse = true;
            m_arFields[(int)Field.MICRValidIndicator].LateParse = true;
            m_arFields[(int)Field.BOFDIndicator].LateParse = true;
            m_arFields[(int)Field.CheckDetailRecordAddendumCount].LateParse = true;
            m_arFields[(int)Field.CorrectionIndicator].LateParse = true;
            m_arFields[(int)Field.ArchiveTypeIndicator].LateParse = true;
            // UserID and ItemCategoryID join the fourteen fields from AuxilliaryOnUs through
            // ArchiveTypeIndicator in the LateParse list.
            m_arFields[(int)Field.UserID].LateParse = true;
            m_arFields[(int)Field.ItemCategoryID].LateParse = true;
        }

        // class accessors
        internal override X9SQLField[] Fields { get { return m_arFields; } }
        /// <summary>
        /// Records 70, 90 and 99 return null here; this record returns its eight extra parameter
        /// definitions.
        /// </summary>
        internal override X9SQLField[] MiscParams { get { return m_arMiscParams; } }
        internal override string[] FieldData { get { return m_arFieldData; } }
        /// <summary>
        /// Returns the array PreSave fills, paired entry by entry with MiscParams.
        /// </summary>
        internal override string[] MiscData { get { return m_arMiscData; } }

        /// <summary>
        /// Reads true only for "1" or "True" in any letter case, so null, empty, "0" and any other
        /// text read false. The setter always writes "1" or "0".
        /// </summary>
        public bool IsImageDuplicate { get { string s = m_arFieldData[(int)Field.IsImageDuplicate]; return s == "1" || string.Equals(s, "True", StringComparison.OrdinalIgnoreCase); } set { m_arFieldData[(int)Field.IsImageDuplicate] = value ? "1" : "0"; } }
        // end Exchange duplicate fields

        public string BundleID { get { return m_arFieldData[(int)Field.BundleID]; } set { m_arFieldData[(int)Field.BundleID] = value; } }
        /// <summary>
        /// RecordType, MICRValidIndicator, BOFDIndicator, CorrectionIndicator,
        /// ArchiveTypeIndicator, the six OnUsField values and IsMicrDuplicate have no setter here,
        /// so outside code can only read them.
        /// </summary>
        public string RecordType { get { return m_arFieldData[(int)Field.RecordType]; } }
        public string AuxilliaryOnUs { get { return m_arFieldData[(int)Field.AuxilliaryOnUs]; } set { m_arFieldData[(int)Field.AuxilliaryOnUs] = value; } }
        public string ExternalProcessingCode { get { return m_arFieldData[(int)Field.ExternalProcessingCode]; } set { m_arFieldData[(int)Field.ExternalProcessingCode] = value; } }
        public string PayorBankRoutingNumber { get { return m_arFieldData[(int)Field.PayorBankRoutingNumber]; } set { m_arFieldData[(int)Field.PayorBankRoutingNumber] = value; } }
        public string PayorBankRoutingNumberCheckDigit { get { return m_arFieldData[(int)Field.PayorBankRoutingNumberCheckDigit]; } set { m_arFieldData[(int)Field.PayorBankRoutingNumberCheckDigit] = value; } }
        public string OnUs { get { return m_arFieldData[(int)Field.OnUs]; } set { m_arFieldData[(int)Field.OnUs] = value; } }
        public string ItemAmount { get { return m_arFieldData[(int)Field.ItemAmount]; } set { m_arFieldData[(int)Field.ItemAmount] = value; } }
        public string ECEInstitutionItemSequenceNumber { get { return m_arFieldData[(int)Field.ECEInstitutionItemSequenceNumber]; } set { m_arFieldData[(int)Field.ECEInstitutionItemSequenceNumber] = value; } }
        public string DocumentationTypeIndicator { get { return m_arFieldData[(int)Field.DocumentationTypeIndicator]; } set { m_arFieldData[(int)Field.DocumentationTypeIndicator] = value; } }
        public string ReturnAcceptanceIndicator { get { return m_arFieldData[(int)Field.ReturnAcceptanceIndicator]; } set { m_arFieldData[(int)Field.ReturnAcceptanceIndicator] = value; } }
        public string MICRValidIndicator { get { return m_arFieldData[(int)Field.MICRValidIndicator]; } }
        public string BOFDIndicator { get { return m_arFieldData[(int)Field.BOFDIndicator]; } }
        public string CheckDetailRecordAddendumCount { get { return m_arFieldData[(int)Field.CheckDetailRecordAddendumCount]; } set { m_arFieldData[(int)Field.CheckDetailRecordAddendumCount] = value; } }
        public string CorrectionIndicator { get { return m_arFieldData[(int)Field.CorrectionIndicator]; } }
        public string ArchiveTypeIndicator { get { return m_arFieldData[(int)Field.ArchiveTypeIndicator]; } }
        /// <summary>
        /// OnUsField1 to OnUsField6 are filled by Parse from the split OnUs text.
        /// </summary>
        public string OnUsField1 { get { return m_arFieldData[(int)Field.OnUsField1]; } }
        public string OnUsField2 { get { return m_arFieldData[(int)Field.OnUsField2]; } }
        public string OnUsField3 { get { return m_arFieldData[(int)Field.OnUsField3]; } }
        public string OnUsField4 { get { return m_arFieldData[(int)Field.OnUsField4]; } }
        public string OnUsField5 { get { return m_arFieldData[(int)Field.OnUsField5]; } }
        public string OnUsField6 { get { return m_arFieldData[(int)Field.OnUsField6]; } }
        public string IngestedAsDuplicate { get { return m_arFieldData[(int)Field.IngestedAsDuplicate]; } set { m_arFieldData[(int)Field.IngestedAsDuplicate] = value; } }
        public string IsMicrDuplicate { get { return m_arFieldData[(int)Field.IsMicrDuplicate]; } }
        /// <summary>
        /// PreSave overwrites IXRoutingNum, IXAuxOnUs, IXOnUs, IXAccountNum, IXCheckNum, AccountNum
        /// and CheckNum on every save. A value set through these setters does not survive a save.
        /// </summary>
        public string IXRoutingNum { get { return m_arFieldData[(int)Field.IXRoutingNum]; } set { m_arFieldData[(int)Field.IXRoutingNum] = value; } }
        public string IXAuxOnUs { get { return m_arFieldData[(int)Field.IXAuxOnUs]; } set { m_arFieldData[(int)Field.IXAuxOnUs] = value; } }
        public string IXOnUs { get { return m_arFieldData[(int)Field.IXOnUs]; } set { m_arFieldData[(int)Field.IXOnUs] = value; } }
        public string IXAccountNum { get { return m_arFieldData[(int)Field.IXAccountNum]; } set { m_arFieldData[(int)Field.IXAccountNum] = value; } }
        public string IXCheckNum { get { return m_arFieldData[(int)Field.IXCheckNum]; } set { m_arFieldData[(int)Field.IXCheckNum] = value; } }
        public string AccountNum { get { return m_arFieldData[(int)Field.AccountNum]; } set { m_arFieldData[(int)Field.AccountNum] = value; } }
        public string CheckNum { get { return m_arFieldData[(int)Field.CheckNum]; } set { m_arFieldData[(int)Field.CheckNum] = value; } }
        /// <summary>
        /// The image index and length values are held as text but map to BigInt and Int parameters,
        /// so they must hold whole numbers in those ranges.
        /// </summary>
        public string FrontImageDataIndex { get { return m_arFieldData[(int)Field.FrontImageDataIndex]; } set { m_arFieldData[(int)Field.FrontImageDataIndex] = value; } }
        public string FrontImageDataLength { get { return m_arFieldData[(int)Field.FrontImageDataLength]; } set { m_arFieldData[(int)Field.FrontImageDataLength] = value; } }
        public string RearImageDataIndex { get { return m_arFieldData[(int)Field.RearImageDataIndex]; } set { m_arFieldData[(int)Field.RearImageDataIndex] = value; } }
        public string RearImageDataLength { get { return m_arFieldData[(int)Field.RearImageDataLength]; } set { m_arFieldData[(int)Field.RearImageDataLength] = value; } }
        public string PickListRef { get { return m_arFieldData[(int)Field.PickListRef]; } set { m_arFieldData[(int)Field.PickListRef] = value; } }
        /// <summary>
        /// Write-only; it stores the integer as decimal text.
        /// </summary>
        public int ItemChannelID { set { m_arFieldData[(int)Field.ItemChannelID] = value.ToString(); } }

        /// <summary>
        /// ImageFile linkage
        /// </summary>
        public string ImageFileID { get { return m_arFieldData[(int)Field.ImageFileID]; } set { m_arFieldData[(int)Field.ImageFileID] = value; } }

        /// <summary>
        /// Item Status
        /// </summary>
        public EItemStatus ItemStatus
        {
            // If ToInteger throws on the stored text, the getter returns Presented instead of
            // passing the exception on.
            get
            {
                try
                {
                    return (EItemStatus)m_arFieldData[(int)Field.ItemStatus].ToInteger();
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
                    // Stores the enum's numeric value as decimal text; the catch falls back to
                    // "0".
                    m_arFieldData[(int)Field.ItemStatus] = ((int)value).ToString();
                }
                catch
                {
                    m_arFieldData[(int)Field.ItemStatus] = "0";
                }
            }
        }

        public EItemStatus IngestedItemStatus
        {
            get
            {
                try
                {
                    // Uses the same fallback as ItemStatus, so a failed conversion reads as
                    // Presented.
                    return (EItemStatus)m_arFieldData[(int)Field.IngestedItemStatus].ToInteger();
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
                    m_arFieldData[(int)Field.IngestedItemStatus] = ((int)value).ToString();
                }
                catch
                {
                    m_arFieldData[(int)Field.IngestedItemStatus] = "0";
                }
            }

        }

        public int? ItemCategoryID
        {
            get
            {
                try
                {
                    // A failed conversion reads as null rather than throwing.
                    return m_arFieldData[(int)Field.ItemCategoryID].ToInteger();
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
                    // Setting null makes value.Value throw InvalidOperationException, and the
                    // catch turns that into an empty string. Setting 7 stores "7".
                    m_arFieldData[(int)Field.ItemCategoryID] = value.Value.ToString();
                }
                catch
                {
                    m_arFieldData[(int)Field.ItemCategoryID] = "";
                }
            }
        }


        //
        // misc params
        //
        public string BankDate28 { get; set; }
        /// <summary>
        /// BankDate28 and SequenceNum28 are not table columns. PreSave copies them into their misc
        /// slots, and the copy constructor carries them over.
        /// </summary>
        public string SequenceNum28 { get; set; }

        public override X937RecordType Type { get { return X937RecordType.X937Record25; } }

        //
        // local funcs
        //

        // U: rebuilds array from file-loaded data
        public override void Parse(byte[] buf, int length, Encoding enc)
        {
            // The base parse fills the field array first, so OnUs holds the parsed text before it
            // is split below.
            base.Parse(buf, length, enc);

            // populate onus fields
            string[] arOnUs = ParseOnUs(OnUs);
            // Keeps only the first six parts, each trimmed, and ignores any further parts. With
            // fewer than six parts, the remaining OnUsField slots keep their earlier values. For
            // example, three parts fill OnUsField1 to OnUsField3 and leave fields 4 to 6 as they
            // were (null on a fresh record).
            for (int i = 0; i < arOnUs.Length; i++)
            {
                string valOnUs = arOnUs[i].Trim();
                switch (i)
                {
                    case 0:
                        m_arFieldData[(int)Field.OnUsField1] = valOnUs;
                        break;
                    case 1:
                        m_arFieldData[(int)Field.OnUsField2] = valOnUs;
                        break;
                    case 2:
                        m_arFieldData[(int)Field.OnUsField3] = valOnUs;
                        break;
                    case 3:
                        m_arFieldData[(int)Field.OnUsField4] = valOnUs;
                        break;
                    case 4:
                        m_arFieldData[(int)Field.OnUsField5] = valOnUs;
                        break;
                    case 5:
                        m_arFieldData[(int)Field.OnUsField6] = valOnUs;
                        break;

                }
            }
        }

        // U: valid all fields have been retrieved from string buffer
        public override bool Valid(int idx)
        {
            // Reports every index as valid, so this record does no per-field checks.
            return true;
        }

        internal override void PreSave()
        {
            // Flags go out as "1" or "0" and the start date as YYYYMMDD text, to fill the Bit and
            // SmallDateTime parameters declared in m_arMiscParams.
            m_arMiscData[(int)MiscID.OP_CheckForDuplicateItems] = LoadOptions.CheckForDuplicateItems ? "1" : "0";
            m_arMiscData[(int)MiscID.OP_IfAuxIsNullUseRTandOnUsOnly] = LoadOptions.IfAuxIsNullUseRTandOnUsOnly ? "1" : "0";
            m_arMiscData[(int)MiscID.OP_DuplicateStartDate] = X9Settings.DuplicateStartDate.ToYYYYMMDD();
            m_arMiscData[(int)MiscID.OP_CheckForDuplicateMicr] = LoadOptions.CheckForDuplicateMicr ? "1" : "0";
            m_arMiscData[(int)MiscID.OP_CheckForDuplicateSeqNums] = LoadOptions.CheckForDuplicateSeqNums ? "1" : "0";
            m_arMiscData[(int)MiscID.BankDate28] = BankDate28;
            m_arMiscData[(int)MiscID.SequenceNum28] = SequenceNum28;
            // SystemMode is sent as its enum's integer text for the TinyInt parameter.
            m_arMiscData[(int)MiscID.SystemMode] = ((int)X9Settings.SystemMode).ToString();

            // The index values keep digits only. IXOnUs is also passed through Left(18): an
            // 18-digit number (at most 999,999,999,999,999,999) fits under the BigInt limit of
            // 9,223,372,036,854,775,807, which the digits of a 20-character on-us field could
            // exceed.
            IXRoutingNum = PayorBankRoutingNumber.RemoveNonNumerics();
            IXOnUs = OnUs.RemoveNonNumerics().Left(18);
            IXAuxOnUs = AuxilliaryOnUs.RemoveNonNumerics();

            string strAccountNum, strCheckNum;

            // Account and check numbers are taken from the on-us and auxiliary on-us values
            // together. They must be set before the next lines, which read AccountNum and CheckNum
            // to build the IX versions.
            GetAccountAndCheckNum(OnUs, AuxilliaryOnUs, out strAccountNum, out strCheckNum);

            AccountNum = strAccountNum;
            CheckNum = strCheckNum;
            IXAccountNum = Micr.GetIXAccountNumText(AccountNum);
            IXCheckNum = Micr.GetIXCheckNumText(CheckNum);

            // The user ID is refreshed from GetCachedUserID on every save, replacing any value set
            // earlier.
            m_arFieldData[(int)Field.UserID] = GetCachedUserID().ToString();
        }

        public override bool Save()
        {
            // Delegates with no connection or transaction, so the PreSave step in the overload
            // below still runs.
            return Save(null, null);
        }

        public override bool Save(SqlConnection sqlConn, SqlTransaction sqlTrans)
        {
            // PreSave must run before base.Save. Otherwise the misc parameters and the derived
            // index, account, check and user fields would not hold current values when the record
            // is saved.
            PreSave();

            return base.Save(sqlConn, sqlTrans);
        }

        public override int FieldCount
        {
            get
            {
                // Returns 43, the number of Field entries before size.
                return (int)Field.size;
            }
        }

        /// <summary>
        /// Default/dummy record - instance
        /// </summary>
        public static BaseRecord Default
        {
            // Builds a new placeholder on each call: an 80-byte line holding "25" followed by 78
            // spaces. It is parsed as ASCII through this class's Parse, so the on-us split runs
            // too. The record is then marked generated and not valid.
            get
            {
                BaseRecord returnval = new X937Record25();
                byte[] bufDef = new byte[80];

                bufDef[0] = (byte)'2'; bufDef[1] = (byte)'5';

                for (int i = 2; i < 80; i++) bufDef[i] = (byte)' ';

                returnval.Parse(bufDef, bufDef.Length, new System.Text.ASCIIEncoding());

                returnval.IsGenerated = true;
                returnval.IsValid = false;

                return returnval;
            }
        }

        public override bool PopulateFromDB(
            SqlDataReader rdr,
            int nOffsetIndex,
            FileStream fs,
            string strDBConn)
        {
            // Adds nothing to the base behaviour, so the item record loads from the database just
            // as the base record does.
            return base.PopulateFromDB(rdr, nOffsetIndex, fs, strDBConn);
        }

    }
}
