/*
 * Turns one item-detail search field (the inherited FieldTag) into the SQL text used to filter and
 * sort on it. DbTable maps the field to a logical table, and TableAlias maps that table to a short
 * alias. DBField then joins the alias to a column name, or uses a ready-made expression as it is.
 * OkToOrderBy and FieldDataType are built from DbTable and DBField, so changing a field's table or
 * column also changes whether it can be sorted and how its values are typed. Every constructor
 * passes its arguments to the base class and then creates a fresh SQLParms.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace MelsaRia.X9SQL.Query {
    /// <summary>
    /// The generic argument EItemDetailField is the type of FieldTag, and every switch below keys
    /// on it.
    /// </summary>
    [Serializable()]
    public class ItemDetailCriteriaP : BaseCriteriaP<EItemDetailField>{

        /// <summary>
        /// Init sets this in every constructor, so it is not null after construction; the copy
        /// constructor then replaces it with an object built from the source's SQLParms.
        /// </summary>
        internal ItemDetailSQLParms SQLParms { get; set; }

        /// <summary>
        /// Works in two steps. The switch picks a bare column name or a full SQL expression, then
        /// the alias from DbTable is put in front unless the text looks like an expression.
        /// Example: ItemAmount falls to the default branch and becomes ItemAmt; it maps to table
        /// Item, alias I, giving I.ItemAmt. The value is rebuilt on every read.
        /// </summary>
        protected override String DBField {
            get {
                String dbField = "";
                switch(FieldTag) {
                case EItemDetailField.ItemStatus:
                    // CAST/COALESCE expressions name their alias inside (I, F, X), which is why
                    // the prefix step below skips them; a NULL column reads as 0.
                    dbField = "CAST(COALESCE(I.ItemStatus, 0) AS int)";
                    break;
                case EItemDetailField.IngestedItemStatus:
                    dbField = "CAST(COALESCE(I.IngestedItemStatus, 0) AS int)";
                    break;
                case EItemDetailField.FlagForDeletion:
                    dbField = "CAST(COALESCE(F.FlagForDeletion, 0) AS bit)";
                    break;
                case EItemDetailField.CloseStatus:
                    dbField = "CAST(COALESCE(X.CloseStatus, 0) AS int)";
                    break;
                case EItemDetailField.IsClosed:
                    // Expressions from m_SQL are used as they are; they get the alias prefix below
                    // only if they contain none of CAST, dbo._fn, CASE or COALESCE.
                    dbField = m_SQL.IsClosed;
                    break;
                case EItemDetailField.IngestedAsDuplicate:
                // Both tags give the same expression, so a filter on either produces identical SQL
                // text.
                case EItemDetailField.DuplicateItemDetected:
                    dbField = m_SQL.IsItemDuplicate;
                    break;
                case EItemDetailField.DuplicateItemMarkedForReturn:
                    dbField = m_SQL.IsDuplicateItemMarkedForReturn;
                    break;
                case EItemDetailField.DuplicateItemReturned:
                    dbField = m_SQL.IsDuplicateItemReturned;
                    break;
                case EItemDetailField.ItemMarkedForReturn:
                    dbField = m_SQL.IsItemMarkedForReturn;
                    break;
                case EItemDetailField.IsInvalidMarkedForReturn:
                    // ReturnRoutingNum from m_SQL is formatted straight into the SQL text as the
                    // function's third argument rather than passed as a parameter.
                    dbField = String.Format("dbo._fnInvalidMarkedForReturn(I.ItemStatus, I.MarkedForReturnReason, {0})", m_SQL.ReturnRoutingNum);
                    break;
                case EItemDetailField.ItemReturned:
                    dbField = m_SQL.IsItemReturned;
                    break;
                case EItemDetailField.MatchAccountNumber:
                     // Explicit names cover fields whose enum name the default renaming would not
                     // turn into the column; for example, MatchAccountNumber would stay unchanged
                     // by it.
                     dbField = "MatchAccountNum";
                    break;
                case EItemDetailField.BOFDDepositAccount:
                    dbField = "BOFDDepAccountNum";
                    break;
                case EItemDetailField.BOFDBusinessDate:
                    dbField = "BOFDBusinessDate";
                    break;
                case EItemDetailField.BOFDSequenceNum:
                    dbField = "BOFDSequenceNum";
                    break;
                case EItemDetailField.SequenceNum:
                    dbField = "SequenceNum";
                    break;
                case EItemDetailField.FileAmount:
                    // The control-table amounts share column names; the alias from DbTable tells
                    // them apart: BundleAmount gives BC.TotalAmt, CashLetterAmount gives
                    // CC.TotalAmt and FileAmount gives FC.FileTotalAmt.
                    dbField = "FileTotalAmt";
                    break;
                case EItemDetailField.BundleAmount:
                case EItemDetailField.CashLetterAmount:
                    dbField = "TotalAmt";
                    break;
                case EItemDetailField.PayorSequenceNum:
                case EItemDetailField.FRBSequenceNum:
                    // Payor and FRB fields share column names and differ only in their table:
                    // PayorSequenceNum gives Payor.EndorsingSeqNum, FRBSequenceNum gives
                    // FRB.EndorsingSeqNum.
                    dbField = "EndorsingSeqNum";
                    break;
                case EItemDetailField.PayorRoutingNum:
                case EItemDetailField.FRBRoutingNum:
                    dbField = "EndorsingRoutingNum";
                    break;
                case EItemDetailField.PayorBusinessDate:
                case EItemDetailField.FRBBusinessDate:
                    dbField = "EndorsingBankDt";
                    break;
                case EItemDetailField.CashLetterBusinessDate:
                    dbField = "BusinessDt";
                    break;
                case EItemDetailField.DuplicateSuspectStatus:
                    // Each of the five suspect fields reads SuspectStatus through the alias m_SQL
                    // returns for its own suspect type, so the type passed here must match the
                    // field.
                    dbField = String.Format("{0}.SuspectStatus", m_SQL.ItemSuspectTableAlias(ESuspectType.Duplicate));
                    break;
                case EItemDetailField.MicrSuspectStatus:
                    dbField = String.Format("{0}.SuspectStatus", m_SQL.ItemSuspectTableAlias(ESuspectType.Micr));
                    break;
                case EItemDetailField.AmountSuspectStatus:
                    dbField = String.Format("{0}.SuspectStatus", m_SQL.ItemSuspectTableAlias(ESuspectType.Amount));
                    break;
                case EItemDetailField.BofdSuspectStatus:
                    dbField = String.Format("{0}.SuspectStatus", m_SQL.ItemSuspectTableAlias(ESuspectType.Bofd));
                    break;
                case EItemDetailField.IqaSuspectStatus:
                    dbField = String.Format("{0}.SuspectStatus", m_SQL.ItemSuspectTableAlias(ESuspectType.Iqa));
                    break;
                case EItemDetailField.IsActive:
                   dbField = m_SQL.IsActiveField;
                    break;
                case EItemDetailField.UserID:
                // All user-ID fields share the column UserID, and the alias separates them:
                // ProcessUserID gives ProcessU.UserID, CloseUserID gives CloseU.UserID,
                // AuditUserID gives L.UserID and UserID gives I.UserID.
                case EItemDetailField.AuditUserID:
                case EItemDetailField.CloseUserID:
                case EItemDetailField.IrdPrintUserID:
                case EItemDetailField.ProcessUserID:
                case EItemDetailField.AccessedByUserID:
                    dbField = "UserID";
                    break;
                case EItemDetailField.UserName:
                // UserName and AuditUserName both map to table User, giving U.UserName;
                // ReservedUserName maps to InUseUser, giving IU.UserName.
                case EItemDetailField.AuditUserName:
                case EItemDetailField.ReservedUserName:
                case EItemDetailField.ProcessUserName:
                case EItemDetailField.AccessedByUserName:
                    dbField = "UserName";
                    break;
                case EItemDetailField.IsReserved:
                    // IsReserved and IsSplit are not listed in DbTable, so they fall to Item and
                    // get the I. prefix unless their text holds one of the expression markers.
                    dbField = ItemDetailQueryP.IsReservedField;
                    break;
                case EItemDetailField.IsSplit:
                    dbField = ItemDetailQueryP.IsSplitField;
                    break;
                case EItemDetailField.LetterSubmitDateTime:
                    // Letter fields map to NoTable, whose alias is empty, so these names are
                    // emitted bare.
                    dbField = "SubmitDateTime";
                    break;
                case EItemDetailField.LetterPrepDateTime:
                    dbField = "PrepDateTime";
                    break;
                case EItemDetailField.LetterPrintDateTime:
                    dbField = "PrintDateTime";
                    break;
                default:
                    // Fallback builds the column from the enum name with fixed, case-sensitive
                    // substring replacements applied in this order. Examples: BusinessDate becomes
                    // BusinessDt, and ECEInstitutionRoutingNum becomes InstRoutingNum. A name such
                    // as PayorBOFDSequenceNum would first become PayorBOFDSeqNum and then
                    // BOFDSeqNum. A new enum value whose name does not convert to the real column
                    // needs its own case above.
                    dbField = FieldTag.ToString();
                    dbField = dbField.Replace("Amount", "Amt");
                    dbField = dbField.Replace("Date", "Dt");
                    dbField = dbField.Replace("ECEInstitution", "Inst");
                    dbField = dbField.Replace("Sequence", "Seq");
                    dbField = dbField.Replace("PayorBOFD", "BOFD");
 
                    break;


                }

                StringBuilder sb = new StringBuilder();
                // The markers are matched as case-sensitive substrings anywhere in the text. An
                // empty alias, from NoTable, ItemSuspect or any table without a case in
                // TableAlias, also means no prefix.
                if (!String.IsNullOrEmpty(TableAlias) && !dbField.Contains("CAST") &&!dbField.Contains("dbo._fn") && !dbField.Contains("CASE") && !dbField.Contains("COALESCE")) {
                    sb.Append(TableAlias);
                    sb.Append(".");
                }
                sb.Append(dbField);
                return sb.ToString();

            }
        }

        /// <summary>
        /// Tells which logical table the field is read from. TableAlias turns this into the prefix
        /// DBField uses, and OkToOrderBy decides sorting from it. Unlisted tags and the explicit
        /// Item group both give Item.
        /// </summary>
        public EDbTable DbTable {
            get {
                EDbTable dbTable = EDbTable.Item;
                switch(FieldTag) {
                case EItemDetailField.FileID:
                case EItemDetailField.OriginRoutingNum:
                case EItemDetailField.IsProcessing:
                case EItemDetailField.FileReleased:
                case EItemDetailField.ChannelID:
                case EItemDetailField.FileRef:
                case EItemDetailField.FlagForDeletion:
                    // FlagForDeletion is listed here, but its DBField expression already names F
                    // inside the CAST, so its table only affects OkToOrderBy, which allows File.
                    dbTable = EDbTable.File;
                    break;
                case EItemDetailField.CLID:
                case EItemDetailField.CashLetterBusinessDate:
                case EItemDetailField.ECERoutingNum:
                    dbTable = EDbTable.CashLetter;
                    break;
                case EItemDetailField.BundleID:
                case EItemDetailField.BusinessDate:
                case EItemDetailField.ECEInstitutionRoutingNum:
                    dbTable = EDbTable.Bundle;
                    break;
                case EItemDetailField.ItemID:
                case EItemDetailField.ItemStatus:
                case EItemDetailField.SequenceNum:
                case EItemDetailField.RoutingNum:
                case EItemDetailField.OnUs:
                case EItemDetailField.AuxOnUs:
                case EItemDetailField.AccountNum:
                case EItemDetailField.CheckNum:
                case EItemDetailField.ItemAmount:
                case EItemDetailField.IngestedAsDuplicate:
                case EItemDetailField.DuplicateItemDetected:
                case EItemDetailField.DuplicateItemMarkedForReturn:
                case EItemDetailField.DuplicateItemReturned:
                case EItemDetailField.ItemMarkedForReturn:
                case EItemDetailField.ItemReturned:
                case EItemDetailField.IsInvalidMarkedForReturn:
                case EItemDetailField.UserID:
                case EItemDetailField.LastUpdated:
                    dbTable = EDbTable.Item;
                    break;
                case EItemDetailField.BOFDRoutingNum:
                case EItemDetailField.BOFDSequenceNum:
                case EItemDetailField.BOFDDepositAccount:
                case EItemDetailField.BOFDBusinessDate:
                    dbTable = EDbTable.BOFD;
                    break;
                case EItemDetailField.PayorRoutingNum:
                case EItemDetailField.PayorBusinessDate:
                case EItemDetailField.PayorSequenceNum:
                    dbTable = EDbTable.Payor;
                    break;
                case EItemDetailField.FRBRoutingNum:
                case EItemDetailField.FRBBusinessDate:
                case EItemDetailField.FRBSequenceNum:
                    dbTable = EDbTable.FRB;
                    break;
                case EItemDetailField.BundleAmount:
                    dbTable = EDbTable.BundleControl;
                    break;
                case EItemDetailField.CashLetterAmount:
                    dbTable = EDbTable.CashLetterControl;
                    break;
                case EItemDetailField.FileAmount:
                    dbTable = EDbTable.FileControl;
                    break;

                case EItemDetailField.DuplicateSuspectStatus:
                case EItemDetailField.MicrSuspectStatus:
                case EItemDetailField.AmountSuspectStatus:
                case EItemDetailField.IqaSuspectStatus:
                case EItemDetailField.BofdSuspectStatus:
                    dbTable = EDbTable.ItemSuspect;
                    break;
                case EItemDetailField.ChannelShortName:
                    dbTable = EDbTable.Channel;
                    break;
                case EItemDetailField.UserName:
                case EItemDetailField.AuditUserName:
                    dbTable = EDbTable.User;
                    break;
                case EItemDetailField.AuditUserID:
                    // AuditUserID is read through the DBLog alias L, while AuditUserName uses
                    // User; the two audit fields do not share a table.
                    dbTable = EDbTable.DBLog;
                    break;
                case EItemDetailField.ProcessUserID:
                case EItemDetailField.ProcessUserName:
                    dbTable = EDbTable.ProcessUser;
                    break;
                case EItemDetailField.AccessedByUserID:
                case EItemDetailField.AccessedByUserName:
                    dbTable = EDbTable.AccessedByUser;
                    break;
                case EItemDetailField.IrdPrintUserID:
                    // IrdPrintUserID and CloseUserID are EDbTable values of their own, each with
                    // its own alias, so the shared UserID column gets a different prefix for each
                    // field.
                    dbTable = EDbTable.IrdPrintUserID;
                    break;
                case EItemDetailField.CloseUserID:
                    dbTable = EDbTable.CloseUserID;
                    break;

                case EItemDetailField.ReviewOrder:
                case EItemDetailField.RoutingStatus:
                case EItemDetailField.HoldDateTime:
                case EItemDetailField.HoldReleaseDateTime:
                case EItemDetailField.IrdPrintDateTime:
                    // ItemEx fields use alias X, the same alias the CloseStatus expression names
                    // inside its CAST, although CloseStatus itself falls to Item here.
                    dbTable = EDbTable.ItemEx;
                    break;
                case EItemDetailField.ItemAdjustmentStatus:
                    dbTable = EDbTable.ItemAdjustment;
                    break;
                case EItemDetailField.NumAccounts:
                case EItemDetailField.IsClosed:
                case EItemDetailField.OverdrawnStatus:
                    // IsClosed maps to SumAccount, but its text comes from m_SQL.IsClosed, so the
                    // SumAccount prefix is added only when that expression lacks the markers.
                    dbTable = EDbTable.SumAccount;
                    break;
                case EItemDetailField.NumLetters:
                    dbTable = EDbTable.SumLetter;
                    break;
                case EItemDetailField.NumPostingNotes:
                    dbTable = EDbTable.SumPostingNote;
                    break;
                case EItemDetailField.ReservedUserName:
                    dbTable = EDbTable.InUseUser;
                    break;

                case EItemDetailField.ItemChannelShortName:
                case EItemDetailField.LetterType:
                case EItemDetailField.LetterStatus:
                case EItemDetailField.LetterSubmitDateTime:
                case EItemDetailField.LetterPrepDateTime:
                case EItemDetailField.LetterPrintDateTime:
                    // NoTable adds no prefix and is still accepted for ordering by OkToOrderBy.
                    dbTable = EDbTable.NoTable;
                    break;
                default:
                    dbTable = EDbTable.Item;
                    break;
                }
                return dbTable;
            }
        }

        /// <summary>
        /// Decided in two passes, first by table and then by a per-field override. These tables
        /// cannot be sorted on: BOFD, Payor, FRB, ItemSuspect, Channel, DBLog, IrdPrintUserID,
        /// CloseUserID, ItemAdjustment, SumAccount, SumLetter and SumPostingNote.
        /// </summary>
        public override Boolean OkToOrderBy {
            get {
                Boolean ok = false;
                switch (DbTable) {
                case EDbTable.File:
                case EDbTable.CashLetter:
                case EDbTable.Bundle:
                case EDbTable.Item:
                case EDbTable.BundleControl:
                case EDbTable.CashLetterControl:
                case EDbTable.FileControl:
                case EDbTable.User:
                case EDbTable.ItemEx:
                case EDbTable.InUseUser:
                case EDbTable.ProcessUser:
                case EDbTable.AccessedByUser:
                case EDbTable.NoTable:
                    ok = true;
                    break;
                default:
                    ok = false;
                    break;
                }

                // User-ID fields are never sortable, even when their table passes the first check.
                // UserID maps to Item and ProcessUserID to ProcessUser; both are allowed above and
                // are set back to false here.
                switch(FieldTag) {
                case EItemDetailField.UserID:
                case EItemDetailField.CloseUserID:
                case EItemDetailField.IrdPrintUserID:
                case EItemDetailField.ProcessUserID:
                case EItemDetailField.AccessedByUserID:
                case EItemDetailField.AuditUserID:
                    ok = false;
                    break;
                }

                return ok;
            }
        }

        /// <summary>
        /// Tables missing from this switch fall through to the empty string, just like NoTable, so
        /// their column is emitted without a prefix. That is ItemSuspect. The suspect-status fields
        /// therefore rely on the alias they format in themselves.
        /// </summary>
        private String TableAlias {
            get {
                String tableAlias = String.Empty;
                switch (DbTable) {
                    case EDbTable.File:
                        tableAlias = "F";
                        break;
                    case EDbTable.CashLetter:
                        tableAlias = "C";
                        break;
                    case EDbTable.Bundle:
                        tableAlias = "B";
                        break;
                    case EDbTable.Item:
                        tableAlias = "I";
                        break;
                    case EDbTable.AddendumA:
                        tableAlias = "AA";
                        break;
                    case EDbTable.AddendumC:
                        tableAlias = "AC";
                        break;
                    case EDbTable.BundleControl:
                        tableAlias = "BC";
                        break;
                    case EDbTable.CashLetterControl:
                        tableAlias = "CC";
                        break;
                    case EDbTable.FileControl:
                        tableAlias = "FC";
                        break;
                    case EDbTable.BOFD:
                        tableAlias = "BOFD";
                        break;
                    case EDbTable.Payor:
                        tableAlias = "Payor";
                        break;
                    case EDbTable.FRB:
                        tableAlias = "FRB";
                        break;
                    case EDbTable.DBLog:
                        tableAlias = "L";
                        break;
                    case EDbTable.User:
                        tableAlias = "U";
                        break;
                    case EDbTable.ProcessUser:
                        tableAlias = "ProcessU";
                        break;
                    case EDbTable.AccessedByUser:
                        tableAlias = "AccessedByU";
                        break;
                    case EDbTable.IrdPrintUserID:
                        tableAlias = "IrdPrintU";
                        break;
                    case EDbTable.CloseUserID:
                        tableAlias = "CloseU";
                        break;
                    case EDbTable.Channel:
                        tableAlias = "CH";
                        break;
                    case EDbTable.ItemEx:
                        tableAlias = "X";
                        break;
                    case EDbTable.ItemAdjustment:
                        tableAlias = "GL";
                        break;
                    case EDbTable.SumAccount:
                        tableAlias = "SumAccount";
                        break;
                    case EDbTable.SumLetter:
                        tableAlias = "SumLetter";
                        break;
                    case EDbTable.SumPostingNote:
                        tableAlias = "SumPostingNote";
                        break;
                    case EDbTable.InUseUser:
                        tableAlias = "IU";
                        break;
                    case EDbTable.NoTable:
                        tableAlias = "";
                        break;
                }
                return tableAlias;
            }
        }

        /// <summary>
        /// Count fields are typed explicitly as numbers. Otherwise the type is inferred from
        /// substrings of the full DBField text, including the alias and any expression, and the
        /// first test that matches wins. Examples: I.ItemAmt is Number, F.IsProcessing is Bool,
        /// B.BusinessDt is Date and I.CheckNum is String.
        /// </summary>
        internal override EFieldDataType FieldDataType {
            get {
                switch(FieldTag) {
                case EItemDetailField.ReviewOrder:
                case EItemDetailField.NumAccounts:
                case EItemDetailField.NumLetters:
                case EItemDetailField.NumPostingNotes:

                case EItemDetailField.UsedCount:
                case EItemDetailField.UnusedCount:

                    return EFieldDataType.Number;

                }
                // Matching covers the whole text, not just the column name. Every status
                // expression matches Status, including the dbo._fnInvalidMarkedForReturn call
                // through I.ItemStatus. Because this test runs first, a name holding both ID and
                // Is counts as Number.
                if (DBField.Contains("ID") || DBField.Contains("Amt") || DBField.Contains("Ref") || DBField.Contains("Status")) {
                    return EFieldDataType.Number;
                }
                // Matches only a capital I, so B.BusinessDt does not count as Bool and goes on to
                // the Dt test.
                if (DBField.Contains("Is") || DBField.Contains("Has")) {
                    return EFieldDataType.Bool;
                }
                if (DBField.Contains("Dt")) {
                    return EFieldDataType.Date;
                }
                return EFieldDataType.String;
            }
        }


        /// <summary>
        /// Gives the instance a new ItemDetailSQLParms; every constructor calls this after its base
        /// constructor has run.
        /// </summary>
        private void Init() {
            SQLParms = new ItemDetailSQLParms();

        }

        public ItemDetailCriteriaP()
            : base() {
            Init();

        }

        /// <summary>
        /// The overloads differ only in which base constructor gets the values, compare method and
        /// order; the base class decides how these are stored and applied.
        /// </summary>
        public ItemDetailCriteriaP(EItemDetailField tag, String strEqualValue, EFieldOrder order)
            : base(tag, strEqualValue, order) {
            Init();
        }

        public ItemDetailCriteriaP(EItemDetailField tag, List<String> EqualValueList, EFieldOrder order)
            : base(tag, EqualValueList, order) {
            Init();
        }

        public ItemDetailCriteriaP(EItemDetailField tag, String lowvalue, String highvalue, EFieldOrder order)
            : base(tag, lowvalue, highvalue, order) {
            Init();
        }

        public ItemDetailCriteriaP(EItemDetailField tag, EFieldCompareMethod compareMethod, EFieldOrder order)
            : base(tag, compareMethod, order) {
            Init();
        }

        public ItemDetailCriteriaP(EItemDetailField tag, String strEqualValue, EFieldCompareMethod compareMethod, EFieldOrder order)
            : base(tag, strEqualValue, compareMethod, order) {
            Init();
        }

        public ItemDetailCriteriaP(EItemDetailField tag, String lowvalue, String highvalue, EFieldCompareMethod compareMethod, EFieldOrder order)
            : base(tag, lowvalue, highvalue, compareMethod, order) {
            Init();
        }
        /// <summary>
        /// Init runs first, and its SQLParms is then replaced by a separate object built from
        /// original.SQLParms, so the copy does not hold the source's instance; how deep that copy
        /// goes depends on the ItemDetailSQLParms constructor.
        /// </summary>
        public ItemDetailCriteriaP(ItemDetailCriteriaP original)
            : base(original) {
            Init();

            SQLParms = new ItemDetailSQLParms(original.SQLParms);

        }

        /// <summary>
        /// Plain enum equality: tags that share a column, such as PayorSequenceNum and
        /// FRBSequenceNum, still compare unequal.
        /// </summary>
        internal override Boolean FieldTagIsEqual(EItemDetailField tag) {
            return FieldTag == tag;
        }

    }

}
