/*
 * Builds T-SQL fragments as strings that other code pastes into larger queries. There are CASE
 * expressions that turn item status, match type, duplicate flags and suspect status into 0/1 flags
 * or item amounts; FROM/JOIN clauses over the item, bundle, cash-letter and file tables; and small
 * helpers that append formatted fields to a StringBuilder. The fragments assume fixed aliases in
 * the surrounding query: I, B, C, F and X from AppendItemTableAndInnerJoins, ISUS plus the suspect
 * type from the suspect joins, and ActiveCL from ActiveCashLettersSubSelect. Several fragments
 * read X9Settings each time they are evaluated, so a change to those settings alters the SQL
 * produced.
 */
using System;
using System.Linq;
using System.Text;
using MelsaRia.Tools;

namespace MelsaRia.X9SQL
{
	[Serializable]
	internal class SQLHelper
	{
		/// <summary>
		/// Guards the status-id properties so they fail with a clear message before looking up ids
		/// in settings that were never loaded.
		/// </summary>
		private void ValidateSettings()
		{
			if (!X9Settings.IsLoaded)
				throw new Exception("X9Settings is not loaded");
		}
		
		/// <summary>
		/// The id is looked up by name on every read and returned as text for embedding as a SQL
		/// literal.
		/// </summary>
		public string ItemStatusReturned { get { ValidateSettings(); return X9Settings.AllItemStatuses.GetId("Returned").ToString(); } }
		public string ItemStatusMarkedForReturn { get { ValidateSettings(); return X9Settings.AllItemStatuses.GetId("MarkedForReturn").ToString(); } }
		public string ItemStatusWaitingReview { get { ValidateSettings(); return X9Settings.AllItemStatuses.GetId("WaitingReview").ToString(); } }

		/// <summary>
		/// Depends on a SumAccount alias and a CloseStatus column that the enclosing query must
		/// provide; either value above 0 counts as closed.
		/// </summary>
		public string IsClosed { get { return "CAST(CASE WHEN SumAccount.MinSplitCloseStatus > 0 OR CloseStatus > 0 THEN 1 ELSE 0 END as bit)"; } }
		/// <summary>
		/// NULL flags count as 0, so an item with both flags NULL is not a duplicate.
		/// </summary>
		public string IsItemDuplicate { get { return "CASE WHEN COALESCE(IsMicrDuplicate, 0) = 1 OR COALESCE(IsImageDuplicate, 0) = 1 THEN 1 ELSE 0 END"; } }
		public string IsMicrDuplicate { get { return "COALESCE(IsMicrDuplicate, 0)"; } }
		public string IsImageDuplicate { get { return "COALESCE(IsImageDuplicate, 0)"; } }
		/// <summary>
		/// If the MarkedForReturn id were 4, this yields "(CASE ItemStatus WHEN 4 THEN 1 ELSE 0
		/// END)".
		/// </summary>
		public string IsItemMarkedForReturn { get { return String.Format("(CASE ItemStatus WHEN {0} THEN 1 ELSE 0 END)", ItemStatusMarkedForReturn); } }
		public string IsItemWaitingReview { get { return String.Format("(CASE ItemStatus WHEN {0} THEN 1 ELSE 0 END)", ItemStatusWaitingReview); } }
		public string FormatMatchTypeItem(EMatchType t) { return String.Format("(CASE MatchType WHEN {0} THEN 1 ELSE 0 END)", ((int)t).ToString()); }

		/// <summary>
		/// Needs the matching ISUS join from AppendSuspectTablesLeftOuterJoin. A SuspectStatus of 1
		/// yields 1; NULL from an unmatched left join yields 0.
		/// </summary>
		public string FormatIsItemSuspectWaitingReview(ESuspectType eSuspectType) { return String.Format("(CASE {0}.SuspectStatus WHEN 1 THEN 1 ELSE 0 END)", ItemSuspectTableAlias(eSuspectType)); }

		/// <summary>
		/// The inverse of a Complete match: every other match type, including NULL, counts as
		/// incomplete.
		/// </summary>
		public string IsItemVendorIncomplete { get { return String.Format("(CASE MatchType WHEN {0} THEN 0 ELSE 1 END)", ((int)EMatchType.Complete).ToString()); } }
		public string IsItemReturned { get { return String.Format("(CASE ItemStatus WHEN {0} THEN 1 ELSE 0 END)", ItemStatusReturned); } }
		/// <summary>
		/// Nests two flags, so the result is the marked-for-return flag for duplicates and 0 for
		/// all other items.
		/// </summary>
		public string IsDuplicateItemMarkedForReturn { get { return String.Format("(CASE {0} WHEN 1 THEN {1} ELSE 0 END)", IsItemDuplicate, IsItemMarkedForReturn); } }
		public string IsDuplicateItemReturned { get { return String.Format("(CASE {0} WHEN 1 THEN {1} ELSE 0 END)", IsItemDuplicate, IsItemReturned); } }
		public string ReturnedItemAmount { get { return String.Format("(CASE ItemStatus WHEN {0} THEN I.ItemAmt ELSE 0 END)", ItemStatusReturned); } }
		public string MarkedForReturnItemAmount { get { return String.Format("(CASE ItemStatus WHEN {0} THEN I.ItemAmt ELSE 0 END)", ItemStatusMarkedForReturn); } }
		public string WaitingReviewItemAmount { get { return String.Format("(CASE ItemStatus WHEN {0} THEN I.ItemAmt ELSE 0 END)", ItemStatusWaitingReview); } }
		public string FormatMatchTypeAmount(EMatchType t) { return String.Format("(CASE MatchType WHEN {0} THEN I.ItemAmt ELSE 0 END)", ((int)t).ToString()); }
		public string VendorIncompleteItemAmount { get { return String.Format("(CASE MatchType WHEN {0} THEN 0 ELSE I.ItemAmt END)", ((int)EMatchType.Complete).ToString()); } }
		public string DuplicateItemAmount { get { return String.Format("(CASE {0} WHEN 1 THEN I.ItemAmt ELSE 0 END)", IsItemDuplicate); } }
		/// <summary>
		/// When S.IsReturnFile is NULL, it falls back to guessing from the file name: any name
		/// containing "return" counts as a return file.
		/// </summary>
		public string IsReturnFile { get { return "CASE WHEN S.IsReturnFile IS NULL THEN (CASE WHEN F.FileName LIKE '%return%' THEN 1 ELSE 0 END) ELSE S.IsReturnFile END"; } }

		/// <summary>
		/// Produces a COALESCE that prefers the manual return routing number, then the BOFD routing
		/// number. Each is used only if it is exactly 9 characters and sorts above "000000000", so
		/// a value of nine zeros or a 5-character value such as '12345' is skipped. When
		/// ReturnICLRequireValidItems is set, DestinationRoutingNum is added as a last fallback, so
		/// the expression cannot be NULL; otherwise it is NULL when both tests fail.
		/// </summary>
		public string ReturnRoutingNum
		{
			get
			{
				const string strMinimumRoutingNum = "000000000";
				StringBuilder sb = new StringBuilder();
				sb.Append("COALESCE(");
				sb.AppendFormat("CASE WHEN I.ManualReturnRoutingNum > '{0}' AND LEN(I.ManualReturnRoutingNum) = 9 THEN I.ManualReturnRoutingNum ELSE null END, \n", strMinimumRoutingNum);

				// Both branches close the COALESCE parenthesis; only the fallback argument
				// differs.
				if (false == X9Settings.ReturnICLRequireValidItems)
					sb.AppendFormat("CASE WHEN BOFD.BOFDRoutingNum > '{0}' AND LEN(BOFD.BOFDRoutingNum) = 9 THEN BOFD.BOFDRoutingNum ELSE null END) \n", strMinimumRoutingNum);
				else
					sb.AppendFormat("CASE WHEN BOFD.BOFDRoutingNum > '{0}' AND LEN(BOFD.BOFDRoutingNum) = 9 THEN BOFD.BOFDRoutingNum ELSE null END, '{1}') \n", strMinimumRoutingNum, X9Settings.DestinationRoutingNum);

				return sb.ToString();
			}
		}

		/// <summary>
		/// With bNullValue false, only 1 maps to true, and NULL or anything else maps to false.
		/// With it true, only 0 maps to false, and NULL maps to true, because CASE NULL WHEN 0 does
		/// not match.
		/// </summary>
		public string GetBitAs(string strDbField, string strAsField, bool bNullValue)
		{
			if (bNullValue == false)
				return string.Format("CAST((CASE {0} WHEN 1 THEN 1 ELSE 0 END) AS bit) AS {1}", strDbField, strAsField);
			else
				return string.Format("CAST((CASE {0} WHEN 0 THEN 0 ELSE 1 END) AS bit) AS {1}", strDbField, strAsField);
		}

		/// <summary>
		/// Leaves a trailing comma, so a list must end with AppendWithNoComma to stay valid SQL.
		/// </summary>
		public void AppendWithComma(string field, ref StringBuilder sb)
		{
			sb.AppendFormat("\n\t{0}, ", field);
		}
		
		public void AppendWithNoComma(string field, ref StringBuilder sb)
		{
			sb.AppendFormat("\n\t{0} ", field);
		}

		/// <summary>
		/// Adds UNION only after existing content, so a builder of SELECTs never starts with UNION.
		/// </summary>
		public void AppendUNION(ref StringBuilder sb)
		{
			if (sb.Length > 0)
				sb.Append("\nUNION\n");
		}

		public void AppendWithNoComma(string field, int nSpacesToIndent, ref StringBuilder sb)
		{
			// Indentation is added after the leading newline and tab.
			string s = new string(' ', nSpacesToIndent);
			sb.AppendFormat("\n\t{0}{1} ", s, field);
		}

		public string GetItemTableAndInnerJoins(bool bUseReturnItemTable, bool bUseCreditItemTable, bool bIncludeImageTables,
						bool bIncludeItemSuspectTable, bool bAllHint)
		{
			StringBuilder sb = new StringBuilder();
			// Convenience form with no indentation that returns a fresh string.
			AppendItemTableAndInnerJoins(bUseReturnItemTable, bUseCreditItemTable, bIncludeImageTables, bIncludeItemSuspectTable, 0, bAllHint, ref sb);
			return sb.ToString();
		}

		public string ItemSuspectTableAlias(ESuspectType eSuspectType)
		{
			// For example, ESuspectType.Amount gives "ISUSAmount"; the other suspect helpers build
			// column names from this alias.
			return String.Format("ISUS{0}", eSuspectType.ToString());
		}

		public void AppendSuspectTablesLeftOuterJoin(bool bUseReturnItemTable, ESuspectType eSuspectType, int nSpacesToIndent, ref StringBuilder sb)
		{
			// Outside MultiSuspectMode nothing is appended, so any fragment using an ISUS alias
			// would then be invalid.
			if (X9Settings.MultiSuspectMode)
			{
				string strEx = ItemSuspectTableAlias(eSuspectType);
				string strET = ((int)eSuspectType).ToString();
				// The join key follows the item table in use, and the suspect type is matched by
				// its integer value. The LEFT join keeps items that have no suspect row, with the
				// suspect columns NULL.
				if (bUseReturnItemTable)
					AppendWithNoComma(String.Format("LEFT OUTER JOIN _ItemSuspect AS {0} ON {0}.ReturnItemID = I.ReturnItemID AND {0}.SuspectType = {1}", strEx, strET), nSpacesToIndent, ref sb);
				else
					AppendWithNoComma(String.Format("LEFT OUTER JOIN _ItemSuspect AS {0} ON {0}.ItemID = I.ItemID AND {0}.SuspectType = {1}", strEx, strET), nSpacesToIndent, ref sb);
			}
		}


		public void AppendItemTableAndInnerJoins(bool bUseReturnItemTable, bool bUseCreditItemTable, bool bIncludeImageTables, 
						bool bIncludeItemSuspectTable, int nSpacesToIndent, bool bAllHint, ref StringBuilder sb)
		{
			// The image branch takes precedence: with image tables requested, the base is always
			// the regular item table, whatever the return and credit flags say. X is joined here
			// by ItemID.
			if (bIncludeImageTables)
			{
				AppendWithNoComma("_X937_52_ImageViewData I52", nSpacesToIndent, ref sb);
				AppendWithNoComma("INNER JOIN _X937_50_ImageViewDetails I50 ON I50.ImgDetailID = I52.ImgDetailID", nSpacesToIndent, ref sb);
				AppendWithNoComma("INNER JOIN _X937_25_Item AS I ON I.ItemID = I50.ItemID", nSpacesToIndent, ref sb);
				AppendWithNoComma("LEFT OUTER JOIN _ItemEx AS X ON X.ItemID = I.ItemID", nSpacesToIndent, ref sb);
			}
			else
			{
				// Whichever table is chosen is aliased I, so the bundle, cash-letter and file
				// joins below work unchanged.
				if (bUseReturnItemTable)
					AppendWithNoComma("_X937_31_ReturnItem AS I", nSpacesToIndent, ref sb);
				else if (bUseCreditItemTable)
					AppendWithNoComma("_X937_61_CreditItem AS I", nSpacesToIndent, ref sb);
				else
					AppendWithNoComma("_X937_25_Item AS I ", nSpacesToIndent, ref sb);
			}

			AppendWithNoComma("INNER JOIN _X937_20_Bundle AS B ON B.BundleID = I.BundleID", nSpacesToIndent, ref sb);
			AppendWithNoComma("INNER JOIN _X937_10_CashLetter AS C ON C.CLID = B.CLID", nSpacesToIndent, ref sb);
			AppendWithNoComma("INNER JOIN _X937_01_File AS F ON F.FileID = C.FileID", nSpacesToIndent, ref sb);
			// Without image tables, X is joined after the file join, keyed on the id column of the
			// chosen item table.
			if (false == bIncludeImageTables)
			{
				if (bUseReturnItemTable)
					AppendWithNoComma("LEFT OUTER JOIN _ItemEx AS X ON X.ReturnItemID = I.ReturnItemID", nSpacesToIndent, ref sb);
				else if( bUseCreditItemTable )
					AppendWithNoComma("LEFT OUTER JOIN _ItemEx AS X ON X.CreditItemID = I.CreditItemID", nSpacesToIndent, ref sb);
				else
					AppendWithNoComma("LEFT OUTER JOIN _ItemEx AS X ON X.ItemID = I.ItemID", nSpacesToIndent, ref sb);
			}
			// Credit items get no suspect joins. MultiSuspectMode is checked both here and inside
			// the helper.
			if (X9Settings.MultiSuspectMode && bIncludeItemSuspectTable && !bUseCreditItemTable)
			{
				AppendSuspectTablesLeftOuterJoin(bUseReturnItemTable, ESuspectType.Amount, nSpacesToIndent, ref sb);
				AppendSuspectTablesLeftOuterJoin(bUseReturnItemTable, ESuspectType.Bofd, nSpacesToIndent, ref sb);
				AppendSuspectTablesLeftOuterJoin(bUseReturnItemTable, ESuspectType.Duplicate, nSpacesToIndent, ref sb);
				AppendSuspectTablesLeftOuterJoin(bUseReturnItemTable, ESuspectType.Iqa, nSpacesToIndent, ref sb);
				AppendSuspectTablesLeftOuterJoin(bUseReturnItemTable, ESuspectType.Micr, nSpacesToIndent, ref sb);
			}
		}

		public string GetSuspectStatusField(ESuspectType st)
		{
			// Normal has no suspect table, so an empty string comes back; callers must not place
			// it in a column list as-is.
			if (st == ESuspectType.Normal)
				return "";
			else
				return String.Format("{0}.SuspectStatus", ItemSuspectTableAlias(st));
		}

		public string GetSuspectUserIDField(ESuspectType st)
		{
			if (st == ESuspectType.Normal)
				return "";
			else
				return String.Format("{0}.SuspectUserID", ItemSuspectTableAlias(st));
		}

		public string GetSuspectDateTimeField(ESuspectType st)
		{
			if (st == ESuspectType.Normal)
				return "";
			else
				return String.Format("{0}.SuspectDateTime", ItemSuspectTableAlias(st));
		}

		public string GetSuspectFieldsField(ESuspectType st)
		{
			if (st == ESuspectType.Normal)
				return "";
			else
				return String.Format("{0}.SuspectFields", ItemSuspectTableAlias(st));
		}

		public string IsActiveField { get {
				// Refers to the ActiveCL alias, which only ActiveCashLettersSubSelect defines.
				// Both are keyed on the same setting, so use them together. A cash letter with no
				// ActiveCL row gives 0.
				if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
					return "CAST(COALESCE(ActiveCL.CLID, 0) as bit)";
				else
					return "CAST(1 as bit)";
			} }
		public string ActiveCashLettersSubSelect { get {
				// Selects distinct cash-letter and summary pairs that match several conditions:
				// summaries with GroupBy = 3, a return-file flag equal to the setting, files not
				// flagged for deletion, and a non-zero sum of SubCount2 through SubCount5.
				return String.Format("(SELECT DISTINCT C.CLID, S.SummaryID FROM _ItemSummary AS S INNER JOIN _ItemCategorySummary AS ICS ON ICS.SummaryID = S.SummaryID LEFT OUTER JOIN _X937_10_CashLetter AS C on C.CLID = S.GroupID LEFT OUTER JOIN _X937_01_File AS F on F.FileID = C.FileID WHERE S.GroupBy = 3 AND S.IsReturnFile={0} AND COALESCE(F.FlagForDeletion, 0)=0 AND (SubCount2+SubCount3+SubCount4+SubCount5 > 0)) AS ActiveCL ", 
X9Settings.ReturnDeposits_Routing_InReturns_OutForwards ? "1" : "0"); } }
	}
}
