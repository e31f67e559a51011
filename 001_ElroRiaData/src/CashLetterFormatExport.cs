/*
 * Builds DataSets whose tables take their columns from a compact spec string, a comma-separated
 * list of "Name" or "Name:type" entries that AddColumns parses. The export DataSet holds one table
 * built from ExportColumns. That table overrides GetRowType and NewRowFromBuilder, so its rows
 * come out as CashLetterExportTableRow. The record field and endorsement zone line DataSets reuse
 * AddColumns on plain DataTables, so their rows stay untyped DataRows.
 */
using System;
using System.Data;

namespace ElroRia.Data
{
    /// <summary>
    /// Typed DataSet of the cash letter format export file: one row per format and record field
    /// (spCashLetterFormatGetForExport), written by ExportToXml and read back by ImportFromXml.
    /// </summary>
    public class CashLetterFormatExport : DataSet
    {
        /// <summary>
        /// Entry order is column order. An entry with no suffix is a string column, and the int and
        /// bool suffixes pick those types; no entry here uses short.
        /// </summary>
        private const string ExportColumns =
            "Id:int,Name,DestinationRT,DestinationName,OriginRT,OriginName,DestinationFormat:int,DeleteRecords,IsEnabled:bool," +
            "IsEnabledCreditRecord:bool,CreditAccountOnUs,CreditRT,CreditAccountName,CreditSequenceNumber,CreditMICRSerial," +
            "CreditFrontImage,CreditBackImage,UpdateCreditImage:bool,IncludeMICRCodeline:bool,IncludeCreditItem:bool," +
            "IncludeCreditAmount:bool,IncludeCreditImage:bool,IncludeRecord26:bool,IncludeRecord28:bool,IsCanadian:bool," +
            "InstitutionRT,PayeeName,PayeeAccountNumber,Branch,Bank,RemittanceCouponRoutingNumber,BaseOutputName,IclExtension," +
            "BundleLimit:int,AddNonCheck:bool,AutoConvertIcl:bool,CreateIclTestFile:bool,IncludePayeeEndorsement:bool," +
            "IclFormatType:int,CreateEof:bool,CreateBlankIcl:bool,CreateIclIfNoItems:bool,ByDepositAccount:bool,IclFolder,ShortName," +
            "RecordNumber:int,Field:int,CashLetter:int,Bundle:int,Item:int,Value,SetAll:bool,AfterConversion:bool," +
            "ItemTableFieldName,Required:bool,SizeMaximum:int,JustifyRight:bool";

        public CashLetterExportTableDataTable CashLetterExportTable { get; }

        public CashLetterFormatExport()
        {
            // The DataSet name becomes the root element name when the set is written as XML.
            DataSetName = nameof(CashLetterFormatExport);
            CashLetterExportTable = new CashLetterExportTableDataTable();
            Tables.Add(CashLetterExportTable);
        }

        /// <summary>
        /// Each entry is split on ':', and any suffix other than "int" or "short" gives a bool
        /// column. Example: "LineNumber:short,LineText" adds LineNumber as short and LineText as
        /// string. A name already in the table makes Columns.Add throw DuplicateNameException.
        /// </summary>
        internal static void AddColumns(DataTable table, string columns)
        {
            foreach (string column in columns.Split(','))
            {
                string[] nameAndType = column.Split(':');
                Type type = nameAndType.Length == 1 ? typeof(string)
                    : nameAndType[1] == "int" ? typeof(int) : nameAndType[1] == "short" ? typeof(short) : typeof(bool);
                table.Columns.Add(nameAndType[0], type);
            }
        }

        public class CashLetterExportTableDataTable : DataTable
        {
            public CashLetterExportTableDataTable() : base("CashLetterExportTable")
            {
                AddColumns(this, ExportColumns);
            }

            /// <summary>
            /// Together the two overrides make NewRow and every row loaded into this table a
            /// CashLetterExportTableRow, so a cast to it reaches the typed getters.
            /// </summary>
            protected override Type GetRowType() => typeof(CashLetterExportTableRow);

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) => new CashLetterExportTableRow(builder);
        }

        public class CashLetterExportTableRow : DataRow
        {
            internal CashLetterExportTableRow(DataRowBuilder builder) : base(builder)
            {
            }

            /// <summary>
            /// Each getter casts the stored value directly, so reading a column that holds DBNull
            /// throws InvalidCastException. Only seven columns have getters; the rest are read by
            /// name.
            /// </summary>
            public int Id => (int)this["Id"];
            public string Name => (string)this["Name"];
            public int RecordNumber => (int)this["RecordNumber"];
            public bool SetAll => (bool)this["SetAll"];
            public bool AfterConversion => (bool)this["AfterConversion"];
            public string ItemTableFieldName => (string)this["ItemTableFieldName"];
            public bool Required => (bool)this["Required"];
        }
    }

    /// <summary>Typed DataSet of one format's record fields (spCashLetterRecordFieldGet).</summary>
    public class CashLetterRecordFieldsDataset : DataSet
    {
        public DataTable CashLetterRecordFieldsDataTable { get; } = new DataTable("CashLetterRecordFieldsDataTable");

        public CashLetterRecordFieldsDataset()
        {
            // These are the field columns of the export table with Id and CashLetterFormatId ahead
            // of them.
            CashLetterFormatExport.AddColumns(CashLetterRecordFieldsDataTable,
                "Id:int,CashLetterFormatId:int,RecordNumber:int,Field:int,CashLetter:int,Bundle:int,Item:int,Value,SetAll:bool," +
                "AfterConversion:bool,ItemTableFieldName,Required:bool,SizeMaximum:int,JustifyRight:bool");
            Tables.Add(CashLetterRecordFieldsDataTable);
        }
    }

    /// <summary>Typed DataSet of one endorsement zone's lines (spEndorsementZoneLineGet).</summary>
    public class EndorsementZoneLinesDataset : DataSet
    {
        public DataTable EndorsementZoneLinesDataTable { get; } = new DataTable("EndorsementZoneLinesDataTable");

        public EndorsementZoneLinesDataset()
        {
            // LineNumber and FontSize are the only entries in these specs with the short suffix.
            CashLetterFormatExport.AddColumns(EndorsementZoneLinesDataTable, "EndorsementZoneId:int,LineNumber:short,LineText,FontSize:short,IsBold:bool");
            Tables.Add(EndorsementZoneLinesDataTable);
        }
    }
}
