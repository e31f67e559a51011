/*
 * Turns a single item-detail search or sort criterion into the SQL column expression and table it
 * refers to. DBField picks a raw column or expression for the FieldTag, DbTable picks the joined
 * table, and TableAlias turns that table into a prefix, so fields that share a column name end up
 * on different joins. OkToOrderBy and FieldDataType both build on these mappings: the first checks
 * the table and the tag, the second inspects the finished DBField text. ItemDetailSQLParms carries
 * flags, all false by default, that each criterion keeps and that the copy constructor carries
 * over.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MelsaRia.X9SQL.Query;

namespace MelsaRia.X9SQL.Query {
	[Serializable]
	public class ItemDetailCriteria : BaseCriteriaP<EItemDetailField> {
		#region Properties

		// Normal SQL property
		internal ItemDetailSQLParms SQLParms { get; set; }

		/// <summary>
		/// Builds the final SQL expression in two steps: the switch picks a bare column or a
		/// complete expression, then an alias from TableAlias is prepended when the result is a
		/// plain column. Several tags share one column name and are told apart only by the alias,
		/// so DBField and DbTable must be kept in step.
		/// </summary>
		protected override string DBField
		{
			get
			{
				var sDBField = "";
				switch (FieldTag)
				{
					case EItemDetailField.ItemStatus:
						// These COALESCE/CAST expressions already qualify their column with I., F.
						// or X., and they contain "CAST", so the alias step below leaves them
						// alone. A NULL status becomes 0.
						sDBField = "CAST(COALESCE(I.ItemStatus, 0) AS int)";
						break;
					case EItemDetailField.IngestedItemStatus:
						sDBField = "CAST(COALESCE(I.IngestedItemStatus, 0) AS int)";
						break;
					case EItemDetailField.MatchAccountNumber:
						sDBField = "MatchAccountNum";
						break;
					case EItemDetailField.BOFDDepositAccount:
						sDBField = "BOFDDepAccountNum";
						break;
					case EItemDetailField.BOFDBusinessDate:
						sDBField = "BOFDBusinessDate";
						break;
					case EItemDetailField.BOFDSequenceNum:
						sDBField = "BOFDSequenceNum";
						break;
					case EItemDetailField.SequenceNum:
						sDBField = "SequenceNum";
						break;
					case EItemDetailField.FileAmount:
						sDBField = "FileTotalAmt";
						break;
					case EItemDetailField.BundleAmount:
					// Both amounts use the same column name; DbTable sends BundleAmount to
					// BundleControl ("BC.TotalAmt") and CashLetterAmount to CashLetterControl
					// ("CC.TotalAmt").
					case EItemDetailField.CashLetterAmount:
						sDBField = "TotalAmt";
						break;
					case EItemDetailField.PayorSequenceNum:
					// Payor and FRB endorsements share the same columns; the "Payor" or "FRB"
					// alias from DbTable picks the join, e.g. FRBSequenceNum becomes
					// "FRB.EndorsingSeqNum".
					case EItemDetailField.FRBSequenceNum:
						sDBField = "EndorsingSeqNum";
						break;
					case EItemDetailField.PayorRoutingNum:
					case EItemDetailField.FRBRoutingNum:
						sDBField = "EndorsingRoutingNum";
						break;
					case EItemDetailField.PayorBusinessDate:
					case EItemDetailField.FRBBusinessDate:
						sDBField = "EndorsingBankDt";
						break;
					case EItemDetailField.CashLetterBusinessDate:
						sDBField = "BusinessDt";
						break;
					case EItemDetailField.DuplicateSuspectStatus:
						// ItemSuspect has no entry in TableAlias, so the alias for each suspect
						// type comes from m_SQL and is written into the expression here.
						sDBField = string.Format("{0}.SuspectStatus", m_SQL.ItemSuspectTableAlias(ESuspectType.Duplicate));
						break;
					case EItemDetailField.MicrSuspectStatus:
						sDBField = string.Format("{0}.SuspectStatus", m_SQL.ItemSuspectTableAlias(ESuspectType.Micr));
						break;
					case EItemDetailField.AmountSuspectStatus:
						sDBField = string.Format("{0}.SuspectStatus", m_SQL.ItemSuspectTableAlias(ESuspectType.Amount));
						break;
					case EItemDetailField.BofdSuspectStatus:
						sDBField = string.Format("{0}.SuspectStatus", m_SQL.ItemSuspectTableAlias(ESuspectType.Bofd));
						break;
					case EItemDetailField.IqaSuspectStatus:
						sDBField = string.Format("{0}.SuspectStatus", m_SQL.ItemSuspectTableAlias(ESuspectType.Iqa));
						break;
					case EItemDetailField.IsActive:
						sDBField = m_SQL.IsActiveField;
						break;
					case EItemDetailField.AuditUserID:
					case EItemDetailField.AccessedByUserID:
					case EItemDetailField.ProcessUserID:
					case EItemDetailField.IrdPrintUserID:
					case EItemDetailField.CloseUserID:
						// The five user-ID tags all read "UserID" on different joins, e.g.
						// AuditUserID gives "L.UserID", ProcessUserID gives "ProcessU.UserID", and
						// CloseUserID gives "CloseU.UserID".
						sDBField = "UserID";
						break;
					case EItemDetailField.ProcessUserName:
					case EItemDetailField.AccessedByUserName:
						sDBField = "UserName";
						break;
					case EItemDetailField.ReservedUserName:
						// Gives the same column as the case above, but DbTable maps
						// ReservedUserName to InUseUser, so the result is "IU.UserName".
						sDBField = "UserName";
						break;
					case EItemDetailField.IsClosed:
						sDBField = m_SQL.IsClosed;
						break;
					case EItemDetailField.IsReserved:
						sDBField = ItemDetailQuery.IsReservedField;
						break;
					case EItemDetailField.IsSplit:
						sDBField = ItemDetailQuery.IsSplitField;
						break;
					case EItemDetailField.LetterSubmitDateTime:
						sDBField = "SubmitDateTime";
						break;
					case EItemDetailField.LetterPrepDateTime:
						sDBField = "PrepDateTime";
						break;
					case EItemDetailField.LetterPrintDateTime:
						sDBField = "PrintDateTime";
						break;
					case EItemDetailField.X9BundleID:
						sDBField = "X937BundleID";
						break;
					case EItemDetailField.IngestedAsDuplicate:
						sDBField = m_SQL.IsItemDuplicate;
						break;
					case EItemDetailField.DuplicateItemDetected:
						sDBField = m_SQL.IsItemDuplicate;
						break;
					case EItemDetailField.DuplicateItemMarkedForReturn:
						sDBField = m_SQL.IsDuplicateItemMarkedForReturn;
						break;
					case EItemDetailField.DuplicateItemReturned:
						sDBField = m_SQL.IsDuplicateItemReturned;
						break;
					case EItemDetailField.ItemMarkedForReturn:
						sDBField = m_SQL.IsItemMarkedForReturn;
						break;
					case EItemDetailField.IsInvalidMarkedForReturn:
						// The function call contains "dbo._fn", so no alias is prepended. The
						// function reads Item columns that are qualified inside it.
						sDBField = string.Format("dbo._fnInvalidMarkedForReturn(I.ItemStatus, I.MarkedForReturnReason, {0})", m_SQL.ReturnRoutingNum);
						break;
					case EItemDetailField.ItemReturned:
						sDBField = m_SQL.IsItemReturned;
						break;
					case EItemDetailField.FlagForDeletion:
						sDBField = "CAST(COALESCE(F.FlagForDeletion, 0) AS bit)";
						break;
					case EItemDetailField.CloseStatus:
						sDBField = "CAST(COALESCE(X.CloseStatus, 0) AS int)";
						break;
					case EItemDetailField.PayorReturnReason:
						sDBField = "ReturnReason";
						break;
					case EItemDetailField.ReturnDateTime:
						sDBField = "ReturnDateTime";
						break;
					case EItemDetailField.RecordedDateTime:
						sDBField = "RecordedDateTime";
						break;
					default:
						// The fallback derives the column from the enum name through ordered
						// substring replacements. For example, ECEInstitutionRoutingNum gives
						// "InstRoutingNum", BusinessDate gives "BusinessDt", and ItemAmount gives
						// "ItemAmt". A new tag whose column does not follow this pattern needs its
						// own case.
						sDBField = FieldTag.ToString();
						sDBField = sDBField.Replace("Amount", "Amt");
						sDBField = sDBField.Replace("Date", "Dt");
						sDBField = sDBField.Replace("ECEInstitution", "Inst");
						sDBField = sDBField.Replace("Sequence", "Seq");
						sDBField = sDBField.Replace("PayorBOFD", "BOFD");
						break;
				}

				var sb = new System.Text.StringBuilder();
				// The alias is skipped when it is empty (NoTable or ItemSuspect) or when the text
				// contains CAST, dbo._fn, CASE or COALESCE, because such expressions carry their
				// own qualifiers. The checks are case-sensitive substring matches on the whole
				// expression.
				if (!string.IsNullOrEmpty(TableAlias)
				 && !sDBField.Contains("CAST") && !sDBField.Contains("dbo._fn") && !sDBField.Contains("CASE") && !sDBField.Contains("COALESCE"))
				{
					sb.Append(TableAlias);
					sb.Append(".");
				}
				sb.Append(sDBField);
				return sb.ToString();
			}
		}

		/// <summary>
		/// Says which joined table holds the field. Tags that are not listed fall back to Item, the
		/// same as the Item group, so an unmapped tag is read from the item row with alias "I".
		/// </summary>
		public EDbTable DbTable
		{
			get
			{
				var eTable = EDbTable.Item;
				switch (FieldTag)
				{
					// File
					case EItemDetailField.FileID:
					case EItemDetailField.OriginRoutingNum:
					case EItemDetailField.IsProcessing:
					case EItemDetailField.FileReleased:
					case EItemDetailField.ChannelID:
					case EItemDetailField.FileRef:
					case EItemDetailField.FlagForDeletion:
					case EItemDetailField.FileName:
					case EItemDetailField.IsIncoming:
					case EItemDetailField.FileExported:
						// File-level tags resolve to alias "F", e.g. FileName gives "F.FileName".
						eTable = EDbTable.File;
						break;
					// CashLetter
					case EItemDetailField.CLID:
					case EItemDetailField.CashLetterBusinessDate:
					case EItemDetailField.ECERoutingNum:
						eTable = EDbTable.CashLetter;
						break;
					// Bundle
					case EItemDetailField.BundleID:
					case EItemDetailField.BusinessDate:
					case EItemDetailField.ECEInstitutionRoutingNum:
					case EItemDetailField.X9BundleID:
						eTable = EDbTable.Bundle;
						break;
					// Item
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
					case EItemDetailField.ManualReturnRoutingNum:
					case EItemDetailField.ReturnDateTime:
					case EItemDetailField.RecordedDateTime:
						eTable = EDbTable.Item;
						break;
					// BOFD
					case EItemDetailField.BOFDRoutingNum:
					case EItemDetailField.BOFDSequenceNum:
					case EItemDetailField.BOFDDepositAccount:
					case EItemDetailField.BOFDBusinessDate:
						eTable = EDbTable.BOFD;
						break;
					// Payor
					case EItemDetailField.PayorRoutingNum:
					case EItemDetailField.PayorBusinessDate:
					case EItemDetailField.PayorSequenceNum:
					case EItemDetailField.PayorReturnReason:
						eTable = EDbTable.Payor;
						break;
					// FRB
					case EItemDetailField.FRBRoutingNum:
					case EItemDetailField.FRBBusinessDate:
					case EItemDetailField.FRBSequenceNum:
						eTable = EDbTable.FRB;
						break;
					// BundleControl
					case EItemDetailField.BundleAmount:
						eTable = EDbTable.BundleControl;
						break;
					// CashLetterControl
					case EItemDetailField.CashLetterAmount:
						eTable = EDbTable.CashLetterControl;
						break;
					// FileControl
					case EItemDetailField.FileAmount:
						eTable = EDbTable.FileControl;
						break;
					case EItemDetailField.DuplicateSuspectStatus:
					case EItemDetailField.MicrSuspectStatus:
					case EItemDetailField.AmountSuspectStatus:
					case EItemDetailField.IqaSuspectStatus:
					case EItemDetailField.BofdSuspectStatus:
						// ItemSuspect gets no alias from TableAlias; the suspect-status
						// expressions in DBField supply their own.
						eTable = EDbTable.ItemSuspect;
						break;
					// Channel
						case EItemDetailField.ChannelShortName:
						eTable = EDbTable.Channel;
						break;
					// User
					case EItemDetailField.UserName:
					case EItemDetailField.AuditUserName:
						eTable = EDbTable.User;
						break;
						// Audit User
					case EItemDetailField.AuditUserID:
						// Only the audit user ID comes from the DBLog join (alias "L").
						// AuditUserName is grouped with User above and gets alias "U".
						eTable = EDbTable.DBLog;
						break;
					// Processing User
					case EItemDetailField.ProcessUserID:
					case EItemDetailField.ProcessUserName:
						eTable = EDbTable.ProcessUser;
						break;
					// Accessed By
					case EItemDetailField.AccessedByUserID:
					case EItemDetailField.AccessedByUserName:
						eTable = EDbTable.AccessedByUser;
						break;
					// Irds By
					case EItemDetailField.IrdPrintUserID:
						eTable = EDbTable.IrdPrintUserID;
						break;
					case EItemDetailField.CloseUserID:
						eTable = EDbTable.CloseUserID;
						break;
					case EItemDetailField.PaperCaptureUserName:
						eTable = EDbTable.PaperCaptureUser;
						break;
					// X table
					case EItemDetailField.ReviewOrder:
					case EItemDetailField.RoutingStatus:
					case EItemDetailField.HoldDateTime:
					case EItemDetailField.HoldReleaseDateTime:
					case EItemDetailField.IrdPrintDateTime:
					case EItemDetailField.IsPaperCapture:
					case EItemDetailField.CarConf:
					case EItemDetailField.MicrConf:
					case EItemDetailField.PaperCaptureUserID:
						eTable = EDbTable.ItemEx;
						break;
					// ItemAdjustment
					case EItemDetailField.ItemAdjustmentStatus:
						eTable = EDbTable.ItemAdjustment;
						break;
					// SumAccount
					case EItemDetailField.NumAccounts:
					case EItemDetailField.IsClosed:
					case EItemDetailField.OverdrawnStatus:
						eTable = EDbTable.SumAccount;
						break;
					// SumLetter
					case EItemDetailField.NumLetters:
						eTable = EDbTable.SumLetter;
						break;
					// SumPostingNote
					case EItemDetailField.NumPostingNotes:
						eTable = EDbTable.SumPostingNote;
						break;
					case EItemDetailField.ReservedUserName:
						eTable = EDbTable.InUseUser;
						break;
					case EItemDetailField.ItemChannelShortName:
					case EItemDetailField.LetterType:
					case EItemDetailField.LetterStatus:
					case EItemDetailField.LetterSubmitDateTime:
					case EItemDetailField.LetterPrepDateTime:
					case EItemDetailField.LetterPrintDateTime:
						// NoTable maps to an empty alias, so these fields are emitted as bare
						// column names and rely on the surrounding query to resolve them.
						eTable = EDbTable.NoTable;
						break;
					default:
						eTable = EDbTable.Item;
						break;
				}
				return eTable;
			}
		}

		/// <summary>
		/// Validity is decided in two passes, and the order matters. The first switch allows
		/// sorting only for tables in its list, and the second switch then forces false for
		/// computed tags whatever their table. For example, IsActive falls to the Item default in
		/// DbTable and passes the first switch, but the second turns it off. SuspectStatus, Payor,
		/// FRB and SumAccount fields are never sortable.
		/// </summary>
		public override bool OkToOrderBy { get {
				var valid = false;
				var tableToSearch = DbTable;
				switch (tableToSearch)
				{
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
					case EDbTable.PaperCaptureUser:
					case EDbTable.NoTable:
						valid = true;
						break;
					default:
						valid = false;
						break;
				}

				switch (FieldTag)
				{
					// Can't order/search by the following fields, in the database field and these values get added after the fact
					case EItemDetailField.NumAccounts:
					case EItemDetailField.IsSplit:
					case EItemDetailField.IsClosed:
					case EItemDetailField.IsActive:
					case EItemDetailField.IsReserved:
					case EItemDetailField.NumLetters:
					case EItemDetailField.NumPostingNotes:
						valid = false;
						break;
				}
				return valid;
			} }
		/// <summary>
		/// Only tables listed here get an alias; ItemSuspect falls through to an empty alias, so its
		/// columns come out unqualified unless DBField already qualifies them.
		/// </summary>
		private string TableAlias
		{
			get
			{
				string sTableAlias = string.Empty;
				// Any table not listed here, ItemSuspect included, keeps the empty-string starting
				// value rather than throwing.
				switch (DbTable)
				{
					case EDbTable.File:
						sTableAlias = "F";
						break;
					case EDbTable.CashLetter:
						sTableAlias = "C";
						break;
					case EDbTable.Bundle:
						sTableAlias = "B";
						break;
					case EDbTable.Item:
						sTableAlias = "I";
						break;
					case EDbTable.AddendumA:
						sTableAlias = "AA";
						break;
					case EDbTable.AddendumC:
						sTableAlias = "AC";
						break;
					case EDbTable.BundleControl:
						sTableAlias = "BC";
						break;
					case EDbTable.CashLetterControl:
						sTableAlias = "CC";
						break;
					case EDbTable.FileControl:
						sTableAlias = "FC";
						break;
					case EDbTable.BOFD:
						sTableAlias = "BOFD";
						break;
					case EDbTable.Payor:
						sTableAlias = "Payor";
						break;
					case EDbTable.FRB:
						sTableAlias = "FRB";
						break;
					case EDbTable.DBLog:
						sTableAlias = "L";
						break;
					case EDbTable.User:
						sTableAlias = "U";
						break;
					case EDbTable.ProcessUser:
						sTableAlias = "ProcessU";
						break;
					case EDbTable.AccessedByUser:
						sTableAlias = "AccessedByU";
						break;
					case EDbTable.PaperCaptureUser:
						sTableAlias = "PaperCaptureU";
						break;
					case EDbTable.IrdPrintUserID:
						sTableAlias = "IrdPrintU";
						break;
					case EDbTable.CloseUserID:
						sTableAlias = "CloseU";
						break;
					case EDbTable.Channel:
						sTableAlias = "CH";
						break;
					case EDbTable.ItemEx:
						sTableAlias = "X";
						break;
					case EDbTable.ItemAdjustment:
						sTableAlias = "GL";
						break;
					case EDbTable.SumAccount:
						sTableAlias = "SumAccount";
						break;
					case EDbTable.SumLetter:
						sTableAlias = "SumLetter";
						break;
					case EDbTable.SumPostingNote:
						sTableAlias = "SumPostingNote";
						break;
					case EDbTable.InUseUser:
						sTableAlias = "IU";
						break;
					case EDbTable.NoTable:
						sTableAlias = "";
						break;
				}
				return sTableAlias;
			}
		}

		/// <summary>
		/// The listed tags are Number explicitly; every other tag is classified by matching
		/// substrings in the finished DBField, alias included, in a fixed order.
		/// </summary>
		internal override EFieldDataType FieldDataType
		{
			get
			{
				var eFieldDataType = EFieldDataType.Number;
				switch (FieldTag)
				{
				    case EItemDetailField.SequenceNum:
				    case EItemDetailField.RoutingNum:
					case EItemDetailField.CheckNum:
					case EItemDetailField.ItemAmount:
					case EItemDetailField.UserID:
					case EItemDetailField.VendorIdentifier:
							eFieldDataType = EFieldDataType.Number;
							break;
					default:
						// The order of the checks decides ties: ID/Amt/Ref/Status win over Is/Has,
						// which win over Dt. For example, IsProcessing gives "F.IsProcessing",
						// which has none of the first group but contains "Is", so it is Bool.
						// BusinessDate gives "B.BusinessDt", which has no "Is" (the match is
						// case-sensitive), so it is Date. FileName gives "F.FileName" and falls
						// through to String.
						if(DBField.Contains("ID") || DBField.Contains("Amt") || DBField.Contains("Ref") || DBField.Contains("Status"))
						{
							eFieldDataType = EFieldDataType.Number;
						}
						else if(DBField.Contains("Is") || DBField.Contains("Has"))
						{
							eFieldDataType = EFieldDataType.Bool;
						}
						else if(DBField.Contains("Dt"))
						{
							eFieldDataType = EFieldDataType.Date;
						}
						else 
						{
							eFieldDataType = EFieldDataType.String;
						}
							break;
				}

				return eFieldDataType;
			}
		}
		#endregion

		/// <summary>
		/// Every constructor calls this, so SQLParms is never null after construction, even when a
		/// base constructor was used.
		/// </summary>
		void Init()
		{
			SQLParms = new ItemDetailSQLParms();
		}

		#region Constructore

		public ItemDetailCriteria() { Init(); }
		public ItemDetailCriteria(EItemDetailField tag, string strEqualValue, EFieldOrder order = EFieldOrder.NoOrder) : base(tag, strEqualValue, order) { Init(); }
		public ItemDetailCriteria(EItemDetailField tag, List<string> EqualValueList, EFieldOrder order) : base(tag, EqualValueList, order) { Init(); }
		public ItemDetailCriteria(EItemDetailField tag, string lowvalue, string highvalue, EFieldOrder order) : base(tag, lowvalue, highvalue, order) { Init(); }
		public ItemDetailCriteria(EItemDetailField tag, EFieldCompareMethod compareMethod, EFieldOrder order) : base(tag, compareMethod, order) { Init(); }
		public ItemDetailCriteria(EItemDetailField tag, string strEqualValue, EFieldCompareMethod compareMethod, EFieldOrder order) : base(tag, strEqualValue, compareMethod, order) { Init(); }
        public ItemDetailCriteria(EItemDetailField tag, string lowvalue, string highvalue, EFieldCompareMethod compareMethod, EFieldOrder order) : base(tag, lowvalue, highvalue, compareMethod, order) { Init(); }
        /// <summary>
        /// Init first creates fresh defaults, which are then replaced by a copy of the source's
        /// flags, so the two criteria do not share one parameter object. An original whose SQLParms
        /// is null makes this throw a NullReferenceException.
        /// </summary>
        public ItemDetailCriteria(ItemDetailCriteria original) : base(original) { Init(); SQLParms = new ItemDetailSQLParms(original.SQLParms); }
		#endregion

		/// <summary>
		/// Compares with == on the enum value only; the values, order and SQLParms play no part.
		/// </summary>
		internal override bool FieldTagIsEqual(EItemDetailField tag)
		{
			return FieldTag == tag;
		}
	}

	/// <summary>
	/// Item Detail Query specific params that control the SQL that is returned
	/// </summary>
	[Serializable]
	internal class ItemDetailSQLParms {
		/// <summary>
		/// Fills in all of the Duplicate columns for the results
		/// </summary>
		public bool IsForItemDuplicates { get; set; }

		/// <summary>
		/// Fills in all of the ImageDuplicates columns for the results
		/// </summary>
		public bool IsForImageDuplicates { get; set; }

		/// <summary>
		/// Used when the Item Detail List is Being used to determine Items in Returns
		/// </summary>
		public bool IsForReturns { get; set; }

		/// <summary>
		/// Used when the Item Detail List is Being used to get Items in to the Suspect Queue
		/// </summary>
		public bool IsForSuspects { get; set; }
		/// <summary>
		/// Used when the Item Detail List is Being used to get Items in to the GL Adjust Credits
		/// </summary>
		public bool IsForCredits { get; set; }
		/// <summary>
		/// Used when the Item Detail List is Being used to get Duplicate Items in Returns
		/// </summary>
		public bool IsForReturnItemDuplicates { get; set; }
		public bool IsForCount { get; set; }
		/// <summary>
		/// When searching by Day instead of by date
		/// </summary>
		public bool IsByDay { get; set; }

		/// <summary>
		/// Sets every flag to false, which is also the default value for bool; a new criterion
		/// starts with none of the query modes turned on.
		/// </summary>
		public ItemDetailSQLParms()
		{
			this.IsForItemDuplicates = false;
			this.IsForImageDuplicates = false;
			this.IsForReturns = false;
			this.IsForSuspects = false;
			this.IsForCredits = false;
			this.IsForReturnItemDuplicates = false;
			this.IsForCount = false;
			this.IsByDay = false;
		}
		/// <summary>
		/// Copies each of the eight flags one by one. Any new flag has to be added here as well, or
		/// copied criteria will quietly reset it to false. A null original throws a
		/// NullReferenceException.
		/// </summary>
		public ItemDetailSQLParms(ItemDetailSQLParms original)
		{
			this.IsForItemDuplicates = original.IsForItemDuplicates;
			this.IsForImageDuplicates = original.IsForImageDuplicates;
			this.IsForReturns = original.IsForReturns;
			this.IsForSuspects = original.IsForSuspects;
			this.IsForCredits = original.IsForCredits;
			this.IsForReturnItemDuplicates = original.IsForReturnItemDuplicates;
			this.IsForCount = original.IsForCount;
			this.IsByDay = original.IsByDay;
		}
	}
}
