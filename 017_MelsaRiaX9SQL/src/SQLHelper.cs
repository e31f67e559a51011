using System;
using System.Linq;
using System.Text;

namespace MelsaRia.X9SQL
{
    [Serializable()] 
    class SQLHelper
    {
        /// <summary>
        /// Guards the status ID properties, which look IDs up in X9Settings and can only do so once
        /// its IsLoaded flag is true.
        /// </summary>
        private void ValidateSettings()
        {
            if (X9Settings.IsLoaded == false)
            {
                throw new Exception("X9Settings is not loaded");
            }
        }

        /// <summary>
        /// Status IDs are returned as text so they can go straight into the CASE expressions below;
        /// each read repeats the settings check and the name lookup.
        /// </summary>
        public string ItemStatusReturned
        {
            get
            {
                ValidateSettings();
                return X9Settings.AllItemStatuses.GetId("Returned").ToString();
            }
        }

        public string ItemStatusMarkedForReturn
        {
            get
            {
                ValidateSettings();
                return X9Settings.AllItemStatuses.GetId("MarkedForReturn").ToString();
            }
        }

        public string ItemStatusWaitingReview
        {
            get
            {
                ValidateSettings();
                return X9Settings.AllItemStatuses.GetId("WaitingReview").ToString();
            }
        }

        /// <summary>
        /// Evaluates to a bit that is 1 when either SumAccount.MinSplitCloseStatus or the row's
        /// CloseStatus is positive; the query must define a SumAccount alias.
        /// </summary>
        public string IsClosed
        {
            get {
                return "CAST(CASE WHEN SumAccount.MinSplitCloseStatus > 0 OR CloseStatus > 0 THEN 1 ELSE 0 END as bit)";
            }
        }

        /// <summary>
        /// NULL duplicate flags are treated as 0, so an item counts as a duplicate only when one of
        /// the two flags is exactly 1.
        /// </summary>
        public string IsItemDuplicate
        {
            get {
                return "CASE WHEN COALESCE(IsMicrDuplicate, 0) = 1 OR COALESCE(IsImageDuplicate, 0) = 1 THEN 1 ELSE 0 END";
            }
        }

        public string IsMicrDuplicate
        {
            get
            {
                return "COALESCE(IsMicrDuplicate, 0)";
            }
        }

        public string IsImageDuplicate
        {
            get
            {
                return "COALESCE(IsImageDuplicate, 0)";
            }
        }

        /// <summary>
        /// Reading this goes through ItemStatusMarkedForReturn, so it throws if X9Settings is not
        /// loaded. Example: with an ID of 4 the result is (CASE ItemStatus WHEN 4 THEN 1 ELSE 0
        /// END).
        /// </summary>
        public string IsItemMarkedForReturn
        {
            get {
                return string.Format("(CASE ItemStatus WHEN {0} THEN 1 ELSE 0 END)", this.ItemStatusMarkedForReturn, 1);
            }
        }

        public string IsItemWaitingReview
        {
            get {
                return string.Format("(CASE ItemStatus WHEN {0} THEN 1 ELSE 0 END)", this.ItemStatusWaitingReview, 1);
            }
        }

        /// <summary>
        /// The enum's integer value is written into the SQL, so the MatchType column must hold the
        /// same numbers as EMatchType.
        /// </summary>
        public string FormatMatchTypeItem(EMatchType t)
        {
            return string.Format("(CASE MatchType WHEN {0} THEN 1 ELSE 0 END)", ((int)t).ToString()); 
        }
        /// <summary>
        /// Reads the status through the per-type suspect alias, so the query must include the
        /// matching join from AppendSuspectTablesLeftOuterJoin; with no suspect row the status is
        /// NULL and the flag is 0.
        /// </summary>
        public string FormatIsItemSuspectWaitingReview(ESuspectType eSuspectType)
        {
            return string.Format("(CASE {0}.SuspectStatus WHEN 1 THEN 1 ELSE 0 END)", ItemSuspectTableAlias(eSuspectType));
        }
        /// <summary>
        /// Inverse of an ExactMatch test: any other match type, including a NULL MatchType that
        /// matches no WHEN, yields 1.
        /// </summary>
        public string IsItemVendorIncomplete
        {
            get
            {
                return string.Format("(CASE MatchType WHEN {0} THEN 0 ELSE 1 END)", ((int)EMatchType.ExactMatch).ToString()); 
            }
        }

        public string IsItemReturned
        {
            get {
                return string.Format("(CASE ItemStatus WHEN {0} THEN 1 ELSE 0 END)", this.ItemStatusReturned, 1);
            }
        }
        

        /// <summary>
        /// Nested CASE: when the duplicate flag is 1 the marked-for-return flag is returned, so the
        /// result is 1 only for items that are both duplicates and marked for return.
        /// </summary>
        public string IsDuplicateItemMarkedForReturn
        {
            get {
                return string.Format("(CASE {0} WHEN 1 THEN {1} ELSE 0 END)", this.IsItemDuplicate, this.IsItemMarkedForReturn);
            }
        }

        public string IsDuplicateItemReturned
        {
            get {
                return string.Format("(CASE {0} WHEN 1 THEN {1} ELSE 0 END)", this.IsItemDuplicate, this.IsItemReturned); ;
            }
        }

        /// <summary>
        /// Amount expressions keep I.ItemAmt for matching rows and 0 otherwise, so wrapping them in
        /// SUM gives per-status totals; the item table must be aliased I.
        /// </summary>
        public string ReturnedItemAmount
        {
            get {
                return string.Format("(CASE ItemStatus WHEN {0} THEN I.ItemAmt ELSE 0 END)", this.ItemStatusReturned);
            }
        }

        public string MarkedForReturnItemAmount
        {
            get
            {
                return string.Format("(CASE ItemStatus WHEN {0} THEN I.ItemAmt ELSE 0 END)", this.ItemStatusMarkedForReturn);
            }
        }

        public string WaitingReviewItemAmount
        {
            get
            {
                return string.Format("(CASE ItemStatus WHEN {0} THEN I.ItemAmt ELSE 0 END)", this.ItemStatusWaitingReview);
            }
        }

        public string FormatMatchTypeAmount(EMatchType t)
        {
            return string.Format("(CASE MatchType WHEN {0} THEN I.ItemAmt ELSE 0 END)", ((int)t).ToString()); 
        }

        /// <summary>
        /// Mirrors IsItemVendorIncomplete: non-exact and NULL match types keep the amount, while
        /// exact matches contribute 0.
        /// </summary>
        public string VendorIncompleteItemAmount
        {
            get
            {
                return string.Format("(CASE MatchType WHEN {0} THEN 0 ELSE I.ItemAmt END)", ((int)EMatchType.ExactMatch).ToString()); 
            }
        }

        public string DuplicateItemAmount
        {
            get {
                return string.Format("(CASE {0} WHEN 1 THEN I.ItemAmt ELSE 0 END)", this.IsItemDuplicate);
            }
        }


        /// <summary>
        /// An explicit S.IsReturnFile wins; only when it is NULL does the file name decide, and any
        /// name containing 'return' counts as a return file. Needs aliases S and F.
        /// </summary>
        public string IsReturnFile
        {
            get
            {
                return "CASE WHEN S.IsReturnFile IS NULL THEN (CASE WHEN F.FileName LIKE '%return%' THEN 1 ELSE 0 END) ELSE S.IsReturnFile END";
            }
        }

        /// <summary>
        /// Picks the first usable routing number: the manual return number, then the BOFD number.
        /// Each must be nine characters and compare above nine zeros as a string, so a value of all
        /// zeros becomes NULL and falls through.
        /// </summary>
        public string ReturnRoutingNum
        {
            get
            {
                string strZeroRoutingNum = "000000000";
                StringBuilder sb = new StringBuilder();
                sb.Append("COALESCE(");
                sb.AppendFormat("CASE WHEN I.ManualReturnRoutingNum > '{0}' AND LEN(I.ManualReturnRoutingNum) = 9 THEN I.ManualReturnRoutingNum ELSE null END, \n", strZeroRoutingNum);

                // Without the valid-items requirement the COALESCE can end as NULL; with it, the
                // configured destination routing number is added as a quoted literal fallback, so
                // the result is not NULL.
                if (X9Settings.ReturnICLRequireValidItems == false)
                {
                    sb.AppendFormat("CASE WHEN BOFD.BOFDRoutingNum > '{0}' AND LEN(BOFD.BOFDRoutingNum) = 9 THEN BOFD.BOFDRoutingNum ELSE null END) \n", strZeroRoutingNum);
                }
                else
                {
                    sb.AppendFormat("CASE WHEN BOFD.BOFDRoutingNum > '{0}' AND LEN(BOFD.BOFDRoutingNum) = 9 THEN BOFD.BOFDRoutingNum ELSE null END, '{1}') \n",
                        strZeroRoutingNum, X9Settings.DestinationRoutingNum);
                }
                return sb.ToString();
            }
        }

        /// <summary>
        /// bNullValue picks what NULL and unexpected values become. With false, only 1 maps to 1,
        /// so NULL gives 0; with true, only 0 maps to 0, so NULL gives 1. Example: GetBitAs("Flag",
        /// "IsSet", true) yields CAST((CASE Flag WHEN 0 THEN 0 ELSE 1 END) AS bit) AS IsSet.
        /// </summary>
        public string GetBitAs(string strDbField, string strAsField, bool bNullValue)
        {
            if (bNullValue == false)
                return string.Format("CAST((CASE {0} WHEN 1 THEN 1 ELSE 0 END) AS bit) AS {1}", strDbField, strAsField);
            return string.Format("CAST((CASE {0} WHEN 0 THEN 0 ELSE 1 END) AS bit) AS {1}", strDbField, strAsField);
        }

        
        /// <summary>
        /// Each field starts on a new tab-indented line; the caller uses the no-comma form for the
        /// last field of a list.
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
        /// Writes UNION only when the builder already holds text, so it can be called before every
        /// SELECT, including the first.
        /// </summary>
        public void AppendUNION(ref StringBuilder sb)
        {
            if (sb.Length > 0)
            {
                sb.Append("\nUNION\n");
            }
        }
        /// <summary>
        /// The indent spaces go after the tab, so nested joins line up in the generated text.
        /// </summary>
        public void AppendWithNoComma(string field, int nSpacesToIndent, ref StringBuilder sb)
        {
            string strSpace = new string(' ', nSpacesToIndent);
            sb.AppendFormat("\n\t{0}{1} ", strSpace, field);
        }
       

        /// <summary>
        /// Wrapper that returns the FROM body with no extra indent.
        /// </summary>
        public string GetItemTableAndInnerJoins(bool bUseReturnItemTable, bool bUseCreditItemTable, bool bIncludeImageTables, bool bIncludeItemSuspectTable, bool bAllHint)
        {
            StringBuilder sb = new StringBuilder();
            AppendItemTableAndInnerJoins(bUseReturnItemTable, bUseCreditItemTable, bIncludeImageTables, bIncludeItemSuspectTable, 0/*nSpacesToIndent*/, bAllHint, ref sb);
            return sb.ToString();
        }

       
        /// <summary>
        /// The alias is ISUS plus the enum member name, e.g. ESuspectType.Amount gives ISUSAmount.
        /// The join and the suspect field getters both use this method, so their names agree.
        /// </summary>
        public string ItemSuspectTableAlias(ESuspectType eSuspectType)
        {
            return string.Format("ISUS{0}", eSuspectType.ToString());
        }

        /// <summary>
        /// Adds nothing unless multi-suspect mode is on. Each join filters on one SuspectType, so
        /// one alias per type can be joined side by side, and LEFT OUTER keeps items that have no
        /// suspect row.
        /// </summary>
        public void AppendSuspectTablesLeftOuterJoin(bool bUseReturnItemTable, ESuspectType eSuspectType, int nSpacesToIndent, ref StringBuilder sb)
        {
            if (!X9Settings.MultiSuspectMode)
            {
                return;
            }

            string strSuspectAlias = ItemSuspectTableAlias(eSuspectType);
            string strSuspectType = ((int)eSuspectType).ToString(); 

            // Return items are keyed by ReturnItemID rather than ItemID.
            if (bUseReturnItemTable)
            {
                AppendWithNoComma(
                    string.Format("LEFT OUTER JOIN _ItemSuspect AS {0} ON {0}.ReturnItemID = I.ReturnItemID AND {0}.SuspectType = {1}", 
                        strSuspectAlias, strSuspectType), 
                        nSpacesToIndent, ref sb);
            }
            else
            {
                AppendWithNoComma(
                    string.Format("LEFT OUTER JOIN _ItemSuspect AS {0} ON {0}.ItemID = I.ItemID AND {0}.SuspectType = {1}",
                        strSuspectAlias, strSuspectType),
                        nSpacesToIndent, ref sb);
            }
        }

        public void AppendItemTableAndInnerJoins(bool bUseReturnItemTable, bool bUseCreditItemTable, bool bIncludeImageTables, bool bIncludeItemSuspectTable,
            int nSpacesToIndent, bool bAllHint, ref StringBuilder sb)
        {
            // Image rows drive this query, so the item comes in through an inner join and X is
            // joined here on ItemID; the later X join is skipped for this case so X is defined
            // only once.
            if (bIncludeImageTables)
            {
		        AppendWithNoComma("_X937_52_ImageViewData I52", nSpacesToIndent, ref sb);
		        AppendWithNoComma("INNER JOIN _X937_50_ImageViewDetails I50 ON I50.ImgDetailID = I52.ImgDetailID", nSpacesToIndent, ref sb);
		        AppendWithNoComma("INNER JOIN _X937_25_Item AS I ON I.ItemID = I50.ItemID", nSpacesToIndent, ref sb);
                AppendWithNoComma("LEFT OUTER JOIN _ItemEx AS X ON X.ItemID = I.ItemID", nSpacesToIndent, ref sb);
            }  
	        else if (bUseReturnItemTable)
            {
                AppendWithNoComma("_X937_31_ReturnItem AS I", nSpacesToIndent, ref sb);
            }
            else if (bUseCreditItemTable)
            {
                AppendWithNoComma("_X937_61_CreditItem AS I", nSpacesToIndent, ref sb);
            }
            else
            {
                AppendWithNoComma("_X937_25_Item AS I ", nSpacesToIndent, ref sb);
            }

            // Every item source is joined to its bundle through I.BundleID, and from there up to
            // the cash letter and the file.
            AppendWithNoComma("INNER JOIN _X937_20_Bundle AS B ON B.BundleID = I.BundleID", nSpacesToIndent, ref sb);

            AppendWithNoComma("INNER JOIN _X937_10_CashLetter AS C ON C.CLID = B.CLID", nSpacesToIndent, ref sb);
            AppendWithNoComma("INNER JOIN _X937_01_File AS F ON F.FileID = C.FileID", nSpacesToIndent, ref sb);

            if (bIncludeImageTables == false)
            {
                if (bUseReturnItemTable)
                {
                    AppendWithNoComma("LEFT OUTER JOIN _ItemEx AS X ON X.ReturnItemID = I.ReturnItemID", nSpacesToIndent, ref sb);
                }
                else if (bUseCreditItemTable)
                {
                    AppendWithNoComma("LEFT OUTER JOIN _ItemEx AS X ON X.CreditItemID = I.CreditItemID", nSpacesToIndent, ref sb);
                }
                else
                {
                    AppendWithNoComma("LEFT OUTER JOIN _ItemEx AS X ON X.ItemID = I.ItemID", nSpacesToIndent, ref sb);
                }
            }

            // Credit items get no suspect joins. AppendSuspectTablesLeftOuterJoin repeats the mode
            // check, and ESuspectType.None gets no join.
            if (X9Settings.MultiSuspectMode && bIncludeItemSuspectTable && bUseCreditItemTable == false)
            {
                AppendSuspectTablesLeftOuterJoin(bUseReturnItemTable, ESuspectType.Amount, nSpacesToIndent, ref sb);
                AppendSuspectTablesLeftOuterJoin(bUseReturnItemTable, ESuspectType.Bofd, nSpacesToIndent, ref sb);
                AppendSuspectTablesLeftOuterJoin(bUseReturnItemTable, ESuspectType.Duplicate, nSpacesToIndent, ref sb);
                AppendSuspectTablesLeftOuterJoin(bUseReturnItemTable, ESuspectType.Iqa, nSpacesToIndent, ref sb);
                AppendSuspectTablesLeftOuterJoin(bUseReturnItemTable, ESuspectType.Micr, nSpacesToIndent, ref sb);
            }
        }

        /// <summary>
        /// None has no joined alias, so an empty string is returned; the three getters below follow
        /// the same rule.
        /// </summary>
        public string GetSuspectStatusField(ESuspectType st)
        {
            if (st == ESuspectType.None)
            {
                return "";
            }
            return string.Format("{0}.SuspectStatus", ItemSuspectTableAlias(st));
        }

        public string GetSuspectUserIDField(ESuspectType st)
        {
            if (st == ESuspectType.None)
            {
                return "";
            }
            return string.Format("{0}.SuspectUserID", ItemSuspectTableAlias(st));
        }

        public string GetSuspectDateTimeField(ESuspectType st)
        {
            if (st == ESuspectType.None)
            {
                return "";
            }
            return string.Format("{0}.SuspectDateTime", ItemSuspectTableAlias(st));
        }

        public string GetSuspectFieldsField(ESuspectType st)
        {
            if (st == ESuspectType.None)
            {
                return "";
            }
            return string.Format("{0}.SuspectFields", ItemSuspectTableAlias(st));
        }

        /// <summary>
        /// With the setting off, every row counts as active. With it on, a row is active only when
        /// the ActiveCL subselect matched, so the query must join ActiveCashLettersSubSelect.
        /// </summary>
        public string IsActiveField
        {
            get
            {
                if (!X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                    return "CAST(1 as bit)";
                return "CAST(COALESCE(ActiveCL.CLID, 0) as bit)";
            }
        }

        /// <summary>
        /// Lists cash letters that have a summary row with GroupBy 3, an IsReturnFile value
        /// matching the same setting, no deletion flag on the file, and SubCount2 through SubCount5
        /// summing above zero. The setting is written as the literal 1 or 0.
        /// </summary>
        public string ActiveCashLettersSubSelect
        {
            get
            {
                return string.Format("(SELECT DISTINCT C.CLID, S.SummaryID FROM _ItemSummary AS S INNER JOIN _ItemCategorySummary AS ICS ON ICS.SummaryID = S.SummaryID LEFT OUTER JOIN _X937_10_CashLetter AS C on C.CLID = S.GroupID LEFT OUTER JOIN _X937_01_File AS F on F.FileID = C.FileID WHERE S.GroupBy = 3 AND S.IsReturnFile={0} AND COALESCE(F.FlagForDeletion, 0)=0 AND (SubCount2+SubCount3+SubCount4+SubCount5 > 0)) AS ActiveCL ", X9Settings.ReturnDeposits_Routing_InReturns_OutForwards ? "1" : "0");
            }
        }

    }
}
