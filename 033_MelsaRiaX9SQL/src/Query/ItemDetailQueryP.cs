/*
 * Builds and runs the SQL that lists item detail rows for forward items, return items and credit
 * items, and also lists duplicate items and a return's clearing history. GetItemDetail and
 * CountItemDetail both go through GetItemDetailSQL. It walks the criteria to choose which of the
 * three item sources to include, joins one SELECT/FROM/WHERE block per source with UNION, and ends
 * with an ORDER BY unless a count is wanted. Every block is shaped by one shared
 * ItemDetailSQLParms object whose flags change between blocks, so GetSelectFields and
 * GetFromClause must run after that block's flags are set. The duplicate queries reuse
 * GetFromClause with null criteria and fill its {0} and {1} slots through string.Format in
 * GetDupItemDetailFromClause. Inherited state read here includes Fields, QueryOptions and the
 * m_SQL helper.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;

using System;
using System.Data.Linq;
using System.Data.SqlClient;
using System.Text;
using System.Web;

namespace MelsaRia.X9SQL.Query
{
    /// <summary>
    /// ItemDetail query based on criteria
    /// </summary>
    internal class ItemDetailQueryP : BaseQueryWithCriteriaP<ItemDetail, EItemDetailField>
    {
        /// <summary>
        /// Parameterized ItemDetail query using the FromClause pattern
        /// </summary>
        public ItemDetailQueryP()
        {
            // Holds the three fields that GetItemDetailSQL appends as default sort keys (FileID,
            // ReviewOrder, PickListRef), along with the BundleID and CLID fields whose equal
            // values choose between the item and return tables.
            InternalFields = new List<EItemDetailField>() {
                EItemDetailField.FileID
                , EItemDetailField.BundleID
                , EItemDetailField.CLID
                , EItemDetailField.ReviewOrder
                , EItemDetailField.PickListRef
            };
        }

        /// <summary>
        /// Bit expression that reads 1 when the left-joined _InUse row (alias INUSE) exists for the
        /// row and 0 when it doesn't. GetFromClause joins INUSE for the item, return and credit
        /// forms whenever it is not building a duplicate count.
        /// </summary>
        internal static string IsReservedField = "CAST((CASE WHEN INUSE.InUseID is NULL THEN 0 ELSE 1 END) AS bit)";
        /// <summary>
        /// Bit expression that reads 1 when the SumAccount aggregate counts more than one account
        /// for the return. For example, NumAccounts 2 gives 1, and NumAccounts 1 or NULL gives 0.
        /// SumAccount is only joined for returns, so non-return blocks select a constant 0 instead.
        /// </summary>
        internal static string IsSplitField = "CAST(CASE WHEN SumAccount.NumAccounts > 1 THEN 1 ELSE 0 END as bit)";

        /// <summary>
        /// Builds the full SQL with ordering (bForCount false) and runs it with the parameter array
        /// the builder produced. It then fills each row's return reason text and field list before
        /// returning the rows.
        /// </summary>
        public List<ItemDetail> GetItemDetail(ConnectionInfo conn, QueryOptions o, List<ItemDetailCriteriaP> criteria, 
            EItemType eItemType, bool bIncludeCredits)
        {

            string sql = GetItemDetailSQL(conn, o, criteria, eItemType, bIncludeCredits, false, out object[] parms);
            var rv = ExecuteQuery(sql, "ItemDetail", parms);
            // Reason text is looked up in code from the single reason character that the select
            // returns, not joined in SQL.
            PopulateReturnReasonText(ref rv);
            return rv;
        }

        /// <summary>
        /// Reuses the unordered SQL (bForCount true) as derived table D and counts one id column
        /// over it. The ORDER BY is left out because SQL Server rejects ORDER BY inside a derived
        /// table that has no TOP.
        /// </summary>
        public long CountItemDetail(ConnectionInfo conn, QueryOptions o, List<ItemDetailCriteriaP> criteria,
            EItemType eItemType, bool bIncludeCredits)
        {
            string sql = GetItemDetailSQL(conn, o, criteria, eItemType, bIncludeCredits, true, out object[] parms);
            // For ForwardItem the count runs over D.ItemID, and for every other type over
            // D.ReturnItemID. COUNT of a column skips NULLs, and the select blocks fill an id
            // column they don't own with -1 as bigint rather than NULL.
            string countSql = string.Format("SELECT CAST(COUNT(D.{0}) as bigint) AS NumRows FROM ({1}) AS D ",
                eItemType == EItemType.ForwardItem ? "ItemID" : "ReturnItemID", sql);
            return ExecuteCountQuery(countSql, "ItemDetail", parms);
        }

        /// <summary>
        /// Walks the criteria once, recording three include flags (items, returns, credits),
        /// building three criteria lists and rewriting letter criteria into EXISTS tests. It then
        /// appends a block for each included source, joined by UNION. selectCriteria feeds the FROM
        /// of every block and the WHERE of the item and credit blocks. Copies flagged for returns
        /// feed the WHERE of the return block. A further set of copies, with some ID fields swapped
        /// for name fields and default keys added, feeds the ORDER BY.
        /// </summary>
        public string GetItemDetailSQL(ConnectionInfo conn, QueryOptions o, List<ItemDetailCriteriaP> criteria, EItemType eItemType,
            bool bIncludeCredits, bool bForCount, out object[] parametersOut)
        {
            // Database options for the DbFile lookups that tell whether a file, cash letter or
            // bundle id belongs to returns.
            var options = DbCommon.GetOptions(X9Settings.ConnectionString);

            // All three sources start included. Most criteria can only narrow them. The exceptions
            // are the file, cash letter and bundle checks below, which set the item and return
            // flags to opposite values.
            bool bIncReturnsTable = true;
            bool bIncItemTable = true;
            bool bIncCreditsTable = true;
            bool bItemCriteriaFound = false;
            bool bPickListCriteriaFound = false;
            // Despite its name, sortCriteria holds the return-flagged copies used as the WHERE of
            // the return block. sortCriteriaReturn holds the ORDER BY keys.
            var sortCriteria = new List<BaseCriteriaP<EItemDetailField>>();
            var sortCriteriaReturn = new List<BaseCriteriaP<EItemDetailField>>();
            var selectCriteria = new List<BaseCriteriaP<EItemDetailField>>();

            //Find out if we can include items and returns

            foreach (var c in criteria)
            {
                // Column on the X table that the letter type and print time criteria also test. It
                // stays empty for every other field.
                string paramField = "";
                // -1 marks an equal value that is missing or not a whole number, which is why the
                // id checks below require n > 0.
                long n = -1;

                switch (c.FieldTag)
                {
                    case EItemDetailField.LetterStatus:
                        paramField = "LetterGenStatus_DEPRECATED";
                        break;
                    case EItemDetailField.LetterType:
                        paramField = "LetterGenType_DEPRECATED";
                        break;
                    case EItemDetailField.LetterPrintDateTime:
                        paramField = "LetterGenDateTime_DEPRECATED";
                        break;
                }

                switch (c.FieldTag)
                {
                    case EItemDetailField.LetterType:
                    case EItemDetailField.LetterStatus:
                    case EItemDetailField.LetterPrintDateTime:
                        {
                            string sWhereCriteria = null;
                            // Letter status is only tested against the letters of the return's
                            // accounts, so it has no X column part, and the Replace calls below
                            // find nothing to change in it.
                            if (c.FieldTag == EItemDetailField.LetterStatus)
                            {
                                sWhereCriteria = "(EXISTS(SELECT L.AccountLetterID FROM _ItemAccount A INNER JOIN _AccountLetter L ON L.ItemAccountID = A.ItemAccountID WHERE ReturnItemID = I.ReturnItemID AND ";
                            }
                            else
                            {
                                // Letter type and print time match when X's value meets the test, or when
                                // any letter on any of the return's accounts matches. {0} is the
                                // letter column and {1} is the parameter.
                                sWhereCriteria = "(X." + paramField + " ={1} OR EXISTS(SELECT L.AccountLetterID FROM _ItemAccount A INNER JOIN _AccountLetter L ON L.ItemAccountID = A.ItemAccountID WHERE ReturnItemID = I.ReturnItemID AND ";
                            }
                            // The base string and the suffix each open a parenthesis, so the two
                            // closing parentheses end the EXISTS and the outer group. {0} and {1}
                            // are left for the WHERE builder to fill with the letter column and
                            // the parameter.
                            c.WhereEqualFormatString = sWhereCriteria + "{0} = {1}))";
                            // The Replace turns the X test into the same bound as the EXISTS test.
                            // For example, the low form for LetterType reads
                            // "(X.LetterGenType_DEPRECATED >={1} OR EXISTS(... AND {0} >= {1}))".
                            // The Replace matches the space before "={1}", so changing that
                            // spacing in the base string would leave the X part as an equality.
                            c.WhereLowFormatString = sWhereCriteria.Replace(" ={1}", " >={1}") + "{0} >= {1}))";
                            c.WhereHighFormatString = sWhereCriteria.Replace(" ={1}", " <={1}") + "{0} <= {1}))";
                            break;
                        }
                    case EItemDetailField.LetterSubmitDateTime:
                    case EItemDetailField.LetterPrepDateTime:
                        {
                            // these values don't exist in X9, need to look in other areas
                            string sWhereCriteria = "(EXISTS(SELECT L.AccountLetterID FROM _ItemAccount A INNER JOIN _AccountLetter L ON L.ItemAccountID = A.ItemAccountID WHERE ReturnItemID = I.ReturnItemID AND ";
                            // Submit and prep times are tested only through the account letters,
                            // so all three forms share one EXISTS prefix and differ only in the
                            // comparison.
                            c.WhereEqualFormatString = sWhereCriteria + "{0} = {1}))";
                            c.WhereLowFormatString = sWhereCriteria + "{0} >= {1}))";
                            c.WhereHighFormatString = sWhereCriteria + "{0} <= {1}))";
                            break;
                        }
                } // end of switch

                // Convert.ToInt64 throws on text such as "abc" or on values beyond the long range.
                // The catch turns both into -1, so "12" gives 12 and "abc" gives -1.
                if (!string.IsNullOrEmpty(c.EqualValue))
                {
                    try
                    {
                        n = Convert.ToInt64(c.EqualValue);
                    }
                    catch
                    {
                        n = -1;
                    }
                }

                // An ItemID criterion stops FileID from being appended as a default sort key after
                // the loop.
                if (c.FieldTag == EItemDetailField.ItemID)
                {
                    bItemCriteriaFound = true;
                }

                // A positive file id chooses between the item and return tables by asking DbFile
                // whether it is a return file. The two flags are always set opposite each other,
                // and a later file, cash letter or bundle criterion replaces an earlier one's
                // answer. The credits flag is not touched here.
                if (c.FieldTag == EItemDetailField.FileID)
                {
                    if (n > 0)
                    {
                        bIncReturnsTable = DbFile.IsReturnFile(options, n);
                        bIncItemTable = !(bIncReturnsTable);
                    }
                }

                // The same choice, made from a cash letter id.
                if (c.FieldTag == EItemDetailField.CLID && n > 0)
                {
                    bIncReturnsTable = DbFile.IsReturnCL(options, n);
                    bIncItemTable = !(bIncReturnsTable);
                }

                // The same choice, made from a bundle id.
                if (c.FieldTag == EItemDetailField.BundleID && n > 0)
                {
                    bIncReturnsTable = DbFile.IsReturnBundle(options, n);
                    bIncItemTable = !(bIncReturnsTable);
                }

                // A PickListRef criterion stops PickListRef from being appended again as a default
                // sort key.
                if (c.FieldTag == EItemDetailField.PickListRef)
                {
                    bPickListCriteriaFound = true;
                }

                // The original criterion is marked as not for returns because it drives the WHERE
                // of the item and credit blocks. Sort-only criteria stay out of selectCriteria, so
                // they shape the ordering but never the filtering.
                c.SQLParms.IsForReturns = false;
                if (!c.SortFieldOnly)
                {
                    selectCriteria.Add(c);
                }
                // Every criterion, sort-only or not, is copied into the ORDER BY list. For the ID
                // fields below, the copy sorts by the matching name field; for example, a UserID
                // criterion orders by UserName.
                var criteriaReturn = new ItemDetailCriteriaP(c);
                if (criteriaReturn.FieldTag == EItemDetailField.ChannelID)
                    criteriaReturn.FieldTag = EItemDetailField.ChannelShortName;
                if (criteriaReturn.FieldTag == EItemDetailField.UserID)
                    criteriaReturn.FieldTag = EItemDetailField.UserName;
                if (criteriaReturn.FieldTag == EItemDetailField.AuditUserID)
                    criteriaReturn.FieldTag = EItemDetailField.AuditUserName;
                if (criteriaReturn.FieldTag == EItemDetailField.ProcessUserID)
                    criteriaReturn.FieldTag = EItemDetailField.ProcessUserName;
                if (criteriaReturn.FieldTag == EItemDetailField.AccessedByUserID)
                    criteriaReturn.FieldTag = EItemDetailField.AccessedByUserName;
                if (criteriaReturn.FieldTag == EItemDetailField.IrdPrintUserID)
                    criteriaReturn.FieldTag = EItemDetailField.IrdPrintUserName;
                if (criteriaReturn.FieldTag == EItemDetailField.CloseUserID)
                    criteriaReturn.FieldTag = EItemDetailField.CloseUserName;
                if (criteriaReturn.FieldTag == EItemDetailField.ItemChannelID)
                    criteriaReturn.FieldTag = EItemDetailField.ItemChannelShortName;

                sortCriteriaReturn.Add(criteriaReturn);
                // A second copy, flagged for returns, becomes part of the return block's WHERE.
                // Like selectCriteria, it leaves out sort-only criteria.
                var criteria2 = new ItemDetailCriteriaP(c);
                criteria2.SQLParms.IsForReturns = true;
                if (!c.SortFieldOnly)
                {
                    sortCriteria.Add(criteria2);
                }
                // A known item type fixes all three flags on every pass, overriding whatever the
                // file, cash letter and bundle lookups set earlier in the same pass. The
                // field-specific narrowing below only runs when the type is neither ReturnItem nor
                // ForwardItem.
                if (eItemType == EItemType.ReturnItem)
                {   //I (the category) is restricted to returns, so skip but keep looking in case we get to X (the index table)
                    bIncItemTable = false;
                    bIncCreditsTable = false;
                    bIncReturnsTable = true;
                }
                else if (eItemType == EItemType.ForwardItem)
                {   //X (the index table) is restricted to forward, so skip but keep looking in case we get to I
                    // ForwardItem also turns credits off, so bIncludeCredits has no effect for
                    // this type.
                    bIncItemTable = true;
                    bIncCreditsTable = false;
                    bIncReturnsTable = false;
                }
                else  //User is unknown, so keep looking
                {
                    // Fields carried only by forward items remove the return block. Fields carried
                    // only by returns remove the item and credit blocks. A CreditItemID criterion
                    // leaves only the credit block. For example, a ReturnReason criterion leaves
                    // the return block alone. Flags are only ever cleared in this switch.
                    switch (c.FieldTag)
                    {
                        case EItemDetailField.ItemID:  // restricted to forward items
                        case EItemDetailField.AuxOnUs:
                        case EItemDetailField.IngestedAsDuplicate:
                        case EItemDetailField.DuplicateItemDetected:
                        case EItemDetailField.DuplicateItemMarkedForReturn:
                        case EItemDetailField.DuplicateItemReturned:
                        case EItemDetailField.IsInvalidMarkedForReturn:
                            {
                                bIncReturnsTable = false;
                                break;
                            }
                        case EItemDetailField.ReturnItemID:   // restricted to returns
                        case EItemDetailField.VendorIdentifier:
                        case EItemDetailField.ReturnReason:
                        case EItemDetailField.ReturnRef:
                            {
                                bIncItemTable = false;
                                bIncCreditsTable = false;
                                break;
                            }
                        case EItemDetailField.CreditItemID:
                            {
                                bIncItemTable = false;
                                bIncReturnsTable = false;
                                break;
                            }
                        default:
                            {
                                break;
                            }
                    }  //end of switch

                    // Credit rows have no value for these fields, so a criterion on any of them
                    // drops the credit block.
                    switch (c.FieldTag)
                    {
                        // fields that credits do not carry
                        case EItemDetailField.ItemID:
                        case EItemDetailField.ReturnItemID:
                        case EItemDetailField.ItemStatus:
                        case EItemDetailField.OnUs:
                        case EItemDetailField.CheckNum:
                        case EItemDetailField.PayorRoutingNum:
                        case EItemDetailField.PayorBusinessDate:
                        case EItemDetailField.PayorSequenceNum:
                        case EItemDetailField.FRBRoutingNum:
                        case EItemDetailField.FRBBusinessDate:
                        case EItemDetailField.FRBSequenceNum:
                        case EItemDetailField.BOFDRoutingNum:
                        case EItemDetailField.BOFDSequenceNum:
                        case EItemDetailField.BOFDDepositAccount:
                        case EItemDetailField.BOFDBusinessDate:
                        case EItemDetailField.ECERoutingNum:
                        case EItemDetailField.ECEInstitutionRoutingNum:
                        case EItemDetailField.IngestedAsDuplicate:
                        case EItemDetailField.DuplicateItemDetected:
                        case EItemDetailField.DuplicateItemMarkedForReturn:
                        case EItemDetailField.DuplicateItemReturned:
                        case EItemDetailField.ItemMarkedForReturn:
                        case EItemDetailField.ItemReturned:
                        case EItemDetailField.IsInvalidMarkedForReturn:
                        case EItemDetailField.IngestedItemStatus:
                        case EItemDetailField.VendorIdentifier:
                        case EItemDetailField.DuplicateSuspectStatus:
                        case EItemDetailField.MicrSuspectStatus:
                        case EItemDetailField.AmountSuspectStatus:
                        case EItemDetailField.IqaSuspectStatus:
                        case EItemDetailField.BofdSuspectStatus:
                        case EItemDetailField.OverdrawnStatus:
                            {
                                bIncCreditsTable = false;
                                break;
                            }
                        default:
                            {
                                break;
                            }
                    }  //end of switch
                }
            }  //end of for

            // Default sort keys follow the caller's keys: FileID unless an ItemID criterion
            // exists, then ReviewOrder always, then PickListRef unless one was given. For example,
            // a single ItemAmount sort criterion yields ItemAmount, FileID, ReviewOrder,
            // PickListRef. The "-1" is the value handed to the criterion constructor.
            if (!bItemCriteriaFound)
            {
                sortCriteriaReturn.Add(new ItemDetailCriteriaP(EItemDetailField.FileID, "-1", EFieldOrder.Ascending));
            }
            sortCriteriaReturn.Add(new ItemDetailCriteriaP(EItemDetailField.ReviewOrder, "-1", EFieldOrder.Ascending));
            if (!bPickListCriteriaFound)
            {
                sortCriteriaReturn.Add(new ItemDetailCriteriaP(EItemDetailField.PickListRef, "-1", EFieldOrder.Ascending));
            }

            // Validate throws when selectCriteria is empty. A request whose criteria are all
            // sort-only therefore fails here, before any SQL is built.
            Validate(selectCriteria);
            // All three lists pass through SetupInternalFields before any clause builder reads
            // them.
            SetupInternalFields(selectCriteria);
            SetupInternalFields(sortCriteriaReturn);
            SetupInternalFields(sortCriteria);


            // One parameter object is shared by all blocks, and its flags are switched before each
            // block is built. IsForSuspects stays true throughout, so in multi-suspect mode every
            // block can select the duplicate suspect status column.
            var sqlParms = new ItemDetailSQLParms();
            sqlParms.IsForItemDuplicates = false;
            sqlParms.IsForReturns = false;
            sqlParms.IsForImageDuplicates = false;
            sqlParms.IsForSuspects = true;
            sqlParms.IsForCredits = false;

            //Start of SQL Walk over criteria to build the ItemDetail query
            var sql = new StringBuilder();
            var parms = new List<object>();
            // Item block. The original criteria supply both its joins and its WHERE, and its
            // parameter list comes back through parms.
            if (bIncItemTable)
            {
                sql.Append(GetSelectClause(sqlParms));
                sql.Append("\n");
                sql.Append(GetFromClause(selectCriteria, sqlParms));
                sql.Append("\n");
                sql.Append(GetWhereClause(selectCriteria, out parms));
            }

            // Return block. The UNION is appended first so it follows the previous block. Its FROM
            // still comes from selectCriteria, while its WHERE comes from the return-flagged
            // copies. Each GetWhereClause call hands back its own parameter list through parms.
            if (bIncReturnsTable)
            {
                sqlParms.IsForReturns = true;
                sqlParms.IsForCredits = false;
                m_SQL.AppendUNION(ref sql);
                sql.Append(GetSelectClause(sqlParms));
                sql.Append("\n");
                sql.Append(GetFromClause(selectCriteria, sqlParms));
                sql.Append("\n");
                sql.Append(GetWhereClause(sortCriteria, out parms));
                sql.Append("\n");
            }

            // Credits are added only when the caller asks for them and neither a criterion nor the
            // item type turned the credits flag off.
            if (bIncludeCredits && bIncCreditsTable)
            {
                sqlParms.IsForReturns = false;
                sqlParms.IsForCredits = true;
                m_SQL.AppendUNION(ref sql);
                sql.Append(GetSelectClause(sqlParms));
                sql.Append("\n");
                sql.Append(GetFromClause(selectCriteria, sqlParms));
                sql.Append("\n");
                sql.Append(GetWhereClause(selectCriteria, out parms));
                sql.Append("\n");
            }

            // The ORDER BY applies to the whole UNION. The count path leaves it out because
            // CountItemDetail wraps this text in a derived table.
            if (!bForCount)
            {
                sql.Append(GetOrderByClause(sortCriteriaReturn));
            }
            //End of SQLWalk

            parametersOut = parms.ToArray();
            return sql.ToString();
        }

        /// <summary>
        /// Maps the first character of each row's return reason through X9Settings into long and
        /// short text. A null or empty reason char, or a long lookup that comes back blank, gives
        /// "Not Set" for both. Each row also receives this query's Fields list.
        /// </summary>
        private void PopulateReturnReasonText(ref List<ItemDetail> list)
        {
            foreach (var i in list)
            {                
                i.ReturnReasonText = ((i.ReturnReasonChar != null && i.ReturnReasonChar.Length > 0) 
                    ? X9Settings.GetReason(i.ReturnReasonChar[0]) : "");
                i.ReturnReasonShortText = ((i.ReturnReasonChar != null && i.ReturnReasonChar.Length > 0)
                    ? X9Settings.GetShortReason(i.ReturnReasonChar[0]) : "");
                // The short text is overwritten together with the long one, so both read "Not Set"
                // whenever the long text is blank, even if a short text was found.
                if (string.IsNullOrWhiteSpace(i.ReturnReasonText))
                {
                    i.ReturnReasonText = "Not Set";
                    i.ReturnReasonShortText = "Not Set";
                }

                i.Fields = Fields;
            }
        }

        /// <summary>
        /// Pages duplicate-query rows by group. A row with IsTheDuplicate set starts a new group,
        /// the loop stops once the group count passes QueryOptions.ProcTop, and rows are kept from
        /// group ProcStart onward. For example, ProcStart 2 and ProcTop 3 over D,n,D,n,D,n,D keep
        /// the second and third D with the row after each, and stop at the fourth D.
        /// </summary>
        protected List<ItemDetail> CopyResultsForDuplicates(IEnumerable<ItemDetail> fromlist)
        {
            var rv = new List<ItemDetail>();

            // A missing QueryOptions is replaced by a default instance, so the ProcTop and
            // ProcStart reads below always have an object.
            if (QueryOptions == null)
            {
                QueryOptions = new QueryOptions();
            }

            int index = 0;
            int itemcount = 0;
            foreach (var item in fromlist)
            {
                index++;
                if (item.IsTheDuplicate == true)
                {
                    itemcount++;
                }

                if (itemcount > QueryOptions.ProcTop)
                {
                    break;
                }

                // Rows before the first flagged row have a group count of 0, so they are only kept
                // when ProcStart is 0 or less.
                if (itemcount >= QueryOptions.ProcStart)
                {
                    item.Fields = Fields;
                    rv.Add(item);
                }
            }

            return rv;
        }

        /// <summary>
        /// Returns the processing history information sorted by the most recent transactions to the earliest
        /// </summary>
        /// <param name="nReturnID">The return item we are looking up the processing history for</param>
        /// <param name="endorsingRoutingNum">The routing number of the endorsing financial institution</param>
        /// <param name="forceRedo">Force a redo of the item hisory on the return</param>
        /// <returns></returns>
        public List<ItemDetail> GetClearingHistory(long? nReturnID, string endorsingRoutingNum, bool forceRedo)
        {
            //MatchItemID > 0 means part of the earlier deposit (clearing)
            //MatchReturnItemID > 0 means part of the return
            string sql = @"SELECT ReturnItemID, MatchItemID, MatchReturnItemID, SequenceNum, RecordedDateTime, ItemAmount, ItemChannelID
                , MatchAccountNum AS BOFDDepAccountNum, BOFDBusinessDate, BOFDAddendCount, MatchReturnRef AS ReturnRef 
                FROM _ItemHistory WHERE ReturnItemID = {0} AND 
                (MatchItemID > 0 OR MatchReturnItemID > 0) 
                ORDER BY RecordedDateTime DESC, MatchReturnItemID DESC, MatchItemID DESC";
            // A null result and an empty one are both treated as no history yet.
            List<ItemDetail> rv = null;
            // Without forceRedo, the stored history is read first, and the rebuild below runs only
            // when that read finds nothing.
            if (forceRedo == false)
            {
                //use what is there and populate if nothing is present
                rv = ExecuteQuery(sql, "GetClearingHistory", nReturnID);

            }
            // When forceRedo is set, rv is still null here, so the history is always rebuilt
            // through DbItemHistory.Update and then read again. Both reads pass the same query
            // text and nReturnID to ExecuteQuery.
            if (rv == null || rv.Count == 0)
            {
                DbItemHistory.Update(DbCommon.GetOptions(), nReturnID, endorsingRoutingNum, forceRedo);
                rv = ExecuteQuery(sql, "GetClearingHistory", nReturnID);
            }

            return rv;
        }

        /// <summary>
        /// Lists the items found as duplicates for an item, return, bundle, cash letter or file.
        /// The result is a UNION of a MICR-match block and an image-hash block, plus a block of
        /// returns when ReturnDeposits_Routing_InReturns_OutForwards is set and the lookup is by
        /// item id. Flags on the shared ItemDetailSQLParms are switched between blocks, and
        /// GetDupItemDetailFromClause puts the scoping column and nID into each block's FROM.
        /// </summary>
        public List<ItemDetail> GetDuplicateItemDetail(EByID eBy, long? nID)
        {
            // First block: MICR duplicates, which GetFromClause matches on routing, on-us and aux
            // on-us.
            var sqlParms = new ItemDetailSQLParms();
            sqlParms.IsForItemDuplicates = true;
            // Suspect columns follow the global multi-suspect setting here, not a fixed true as in
            // GetItemDetailSQL.
            sqlParms.IsForSuspects = X9Settings.MultiSuspectMode;

            var sql = new StringBuilder();

            sql.Append("SELECT ");
            sql.Append(GetSelectFields(sqlParms));
            sql.Append("\n");
            sql.Append(GetDupItemDetailFromClause(eBy, nID, sqlParms));
            sql.Append("\n");

            m_SQL.AppendUNION(ref sql);

            // Second block: image duplicates. IsForItemDuplicates is cleared so GetFromClause
            // builds the image-hash subquery instead of the MICR one. DuplicateItemID and
            // IsTheDuplicate keep the same I2-based expressions.
            sqlParms.IsForImageDuplicates = true;
            sqlParms.IsForItemDuplicates = false;
            sql.Append("SELECT ");
            sql.Append(GetSelectFields(sqlParms));
            sql.Append("\n");
            sql.Append(GetDupItemDetailFromClause(eBy, nID, sqlParms));
            sql.Append("\n");
            // Third block: return items whose MatchItemID is the given item id. DuplicateItemID
            // comes from I.MatchItemID here, so the column lists of all three blocks still line
            // up.
            if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards == true && eBy == EByID.ItemID)
            {
                m_SQL.AppendUNION(ref sql);
                sqlParms.IsForReturns = true;
                sqlParms.IsForImageDuplicates = false;
                sqlParms.IsForItemDuplicates = false;
                sqlParms.IsForReturnItemDuplicates = true;
                sql.Append($"SELECT  ");
                sql.Append(GetSelectFields(sqlParms));
                sql.Append("\n");
                sql.Append(GetDupItemDetailFromClause(eBy, nID, sqlParms));
                // The WHERE follows the FROM directly, because in this block none of the duplicate
                // subqueries, and none of their {0}/{1} slots, are generated.
                sql.Append($"\nWHERE I.MatchItemId={nID}");
                sql.Append("\n");                
            }

            // The ordering applies to the whole UNION. With the setting on, rows come newest
            // recorded time first. Otherwise they are grouped by duplicate id, with the duplicate
            // itself ahead of its matches, which is the order CopyResultsForDuplicates pages on.
            if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
            {
                m_SQL.AppendWithNoComma("ORDER BY COALESCE(I.RecordedDateTime, F.RecdDttm) desc", ref sql);
            }
            else
            {
                m_SQL.AppendWithNoComma("ORDER BY DuplicateItemId DESC, IsTheDuplicate DESC, I.ItemID DESC", ref sql);
            }

            //executing in other than duplicate analysis may skew results because of the choice of how the count was performed by ItemID
            //i.e. count(*) vs. count(distinct itemid)
            if (eBy == EByID.ItemID || eBy == EByID.ReturnItemID)
            {
                // Item and return lookups return every row as read, without group paging or reason
                // text.
                return ExecuteQuery(sql.ToString(), $"DuplicateItemDetail{eBy.ToString()}");
            }

            // Other lookups pass CopyResultsForDuplicates to ExecuteQuery along with the text, and
            // the list that comes back then gets its reason text.
            var rv = ExecuteQuery(sql.ToString(), $"DuplicateItemDetail{eBy.ToString()}", CopyResultsForDuplicates);
            PopulateReturnReasonText(ref rv);
            return rv;
        }

        /// <summary>
        /// Counts the rows of the MICR and image duplicate blocks, selecting only the two ids each
        /// block needs. IsForCount makes GetFromClause drop the in-use, user and channel joins for
        /// forward items and widen the image subquery to QueryOptions.MaxTop, so the count isn't
        /// limited to one page. Unlike the listing, no return block is counted.
        /// </summary>
        public long CountDuplicateItemDetail(EByID eBy, long? nID)
        {
            var parms = new List<object>();
            parms.Add(nID);

            var sqlParms = new ItemDetailSQLParms();
            sqlParms.IsForItemDuplicates = true;
            sqlParms.IsForSuspects = X9Settings.MultiSuspectMode;
            sqlParms.IsForCount = true;

            var sql = new StringBuilder();

            // The outer COUNT of ItemID runs over both blocks through the derived table named Both
            // at the end.
            sql.Append("SELECT CAST(COUNT(ItemID) as bigint) as NumRows FROM ( \n");

            sql.Append("SELECT I.ItemID, I2.ItemID AS DuplicateItemID \n");
            sql.Append(GetDupItemDetailFromClause(eBy, nID, sqlParms));
            sql.Append("\n");

            m_SQL.AppendUNION(ref sql);
            sqlParms.IsForImageDuplicates = true;
            sqlParms.IsForItemDuplicates = false;
            sql.Append("SELECT I.ItemID, I2.ItemID AS DuplicateItemID \n");
            sql.Append(GetDupItemDetailFromClause(eBy, nID, sqlParms));
            sql.Append("\n");
            sql.Append(") Both");

            return ExecuteCountQuery(sql.ToString(), "CountDuplicateItemDetail", parms.ToArray());
        }

        /// <summary>
        /// Bit column that reads 1 when _X937_50_ImageViewDetails has any row for this row's id,
        /// using the given column name on both sides. For example, "CreditItemID" gives "WHERE
        /// CreditItemID=I.CreditItemID".
        /// </summary>
        private string FormatHasImageInFile(string sItemId)
        {
            string sql = string.Format("CAST(CASE WHEN (SELECT COUNT(ImgDetailID) FROM _X937_50_ImageViewDetails WHERE {0}=I.{0}) > 0 THEN 1 ELSE 0 END AS bit) AS HasImageInFile",
                sItemId);
            return sql;
        }

        /// <summary>
        /// Format a SELECT field clause
        /// </summary>
        protected override string GetSelectFields(object options)
        {
            // Builds the column list for one UNION block. Which fields appear depends on
            // IncludeSelectField, not on the block, and a block lacking a field selects a typed
            // constant for it (-1 as bigint for ids, '' for text, GetDate() for dates, CAST(0 as
            // bit) for flags). That keeps the column count and order equal across blocks, as UNION
            // pairs columns by position. DuplicateItemID is the exception: it adds nothing unless
            // a duplicate flag is set.
            var sqlOptions = (ItemDetailSQLParms)options;
            var rv = new StringBuilder();
            // Return and credit rows have no forward item id, so that position holds -1 as bigint.
            if (IncludeSelectField(EItemDetailField.ItemID))
            {
                if (sqlOptions.IsForReturns || sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("CAST(-1 as bigint) AS ItemID", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("I.ItemID", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.DuplicateItemID))
            {
                // Both duplicate blocks read the matched id from the I2 subquery joined in
                // GetFromClause. The return-duplicate block takes it from MatchItemID instead.
                if (sqlOptions.IsForItemDuplicates || sqlOptions.IsForImageDuplicates)
                {
                    m_SQL.AppendWithComma("I2.ItemID AS DuplicateItemID", ref rv);
                }
                if (sqlOptions.IsForReturnItemDuplicates)
                {
                    m_SQL.AppendWithComma("I.MatchItemID AS DuplicateItemID", ref rv);
                }

            }
            if (IncludeSelectField(EItemDetailField.ReturnItemID))
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma("I.ReturnItemID AS ReturnItemID", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(-1 as bigint) AS ReturnItemID", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.CreditItemID))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("I.CreditItemID AS CreditItemID", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(-1 as bigint) AS CreditItemID", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.PickListRef))
            {
                m_SQL.AppendWithComma("I.PickListRef", ref rv);
            }
            // ID and name come as a pair, so requesting either one adds both columns. The name
            // comes from the _User join U in GetFromClause.
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.UserID, EItemDetailField.UserName }))
            {
                m_SQL.AppendWithComma("I.UserID", ref rv);
                m_SQL.AppendWithComma("U.UserName", ref rv);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ReservedUserID, EItemDetailField.ReservedUserName }))
            {
                // INUSE is the _InUse left join, so both columns are NULL when the row is not
                // reserved.
                m_SQL.AppendWithComma("INUSE.UserID AS ReservedUserID", ref rv);
                m_SQL.AppendWithComma("IU.UserName AS ReservedUserName", ref rv);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.IrdPrintUserID, EItemDetailField.IrdPrintUserName }))
            {
                // IrdPrintU and the other user aliases below are joined in GetFromClause under the
                // same field test, so the two methods must keep those tests matched.
                m_SQL.AppendWithComma("X.IrdPrintUserID", ref rv);
                m_SQL.AppendWithComma("IrdPrintU.UserName AS IrdPrintUserName", ref rv);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.CloseUserID, EItemDetailField.CloseUserName }))
            {
                m_SQL.AppendWithComma("X.CloseUserID", ref rv);
                m_SQL.AppendWithComma("CloseU.UserName AS CloseUserName", ref rv);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ProcessUserID, EItemDetailField.ProcessUserName }))
            {
                m_SQL.AppendWithComma("X.ProcessUserID", ref rv);
                m_SQL.AppendWithComma("ProcessU.UserName AS ProcessUserName", ref rv);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.AccessedByUserID, EItemDetailField.AccessedByUserName }))
            {
                m_SQL.AppendWithComma("X.AccessedByUserID", ref rv);
                m_SQL.AppendWithComma("AccessedByU.UserName AS AccessedByUserName", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.IsReserved))
            {
                // Uses IsReservedField, which tests the same INUSE join as the reserved user
                // columns.
                m_SQL.AppendWithComma($"{IsReservedField} as IsReserved", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.BundleID))
            {
                m_SQL.AppendWithComma("B.BundleID", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.CLID))
            {
                m_SQL.AppendWithComma("C.CLID", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.X9BundleID))
            {
                m_SQL.AppendWithComma("X937BundleID AS X9BundleID", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.X9CashLetterID))
            {
                m_SQL.AppendWithComma("CashLetterID AS X9CashLetterID", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.FileID))
            {
                m_SQL.AppendWithComma("F.FileID", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.ChannelID))
            {
                m_SQL.AppendWithComma("F.ChannelID", ref rv);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ItemChannelID, EItemDetailField.ItemChannelShortName }))
            {
                m_SQL.AppendWithComma("I.ItemChannelID", ref rv);
                // Rows whose channel join finds nothing show '000' as the short name.
                // GetFromClause joins CH on either the item's or the file's channel.
                m_SQL.AppendWithComma("CASE WHEN CH.ShortName IS NULL THEN '000' ELSE CH.ShortName END AS ItemChannelShortName", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.ItemCategoryID))
            {
                m_SQL.AppendWithComma("I.ItemCategoryID", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.OriginalItemCategoryID))
            {
                m_SQL.AppendWithComma("I.OriginalItemCategoryID", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.PreviousItemCategoryID))
            {
                m_SQL.AppendWithComma("I.PreviousItemCategoryID", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.RoutingRule))
            {
                m_SQL.AppendWithComma("CAST(COALESCE(I.RoutingRule, 0) as int) AS RoutingRule", ref rv);
                // RoutedDateTime comes with RoutingRule, so that field always adds two columns
                // together.
                m_SQL.AppendWithComma("RoutedDateTime", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.ReturnStatus))
            {
                // Only return rows carry a return status. Other blocks select 0 so the column
                // stays an int in every block.
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma("CAST(COALESCE(I.ReturnStatus, 0) as int) AS ReturnStatus", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(0 as int) AS ReturnStatus", ref rv);
                }

            }
            if (IncludeSelectField(EItemDetailField.MatchAccountNumber))
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma("I.MatchAccountNum AS MatchAccountNumber", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("'' AS MatchAccountNumber", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.ReturnRef))
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma("I.ReturnRef", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(-1 as bigint) AS ReturnRef", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.ReturnReason))
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma("I.ReturnReason", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("' ' AS ReturnReason", ref rv);
                }
            }
            // Returns read the vendor id from the return row, while items and credits read it from
            // the file.
            if (IncludeSelectField(EItemDetailField.VendorIdentifier))
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma("I.VendorIdentifier", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("F.VendorIdentifier", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.FileExists))
            {
                m_SQL.AppendWithComma(m_SQL.GetBitAs("F.FileExists", "FileExists", true), ref rv);
            }
            if (IncludeSelectField(EItemDetailField.FlagForDeletion))
            {
                m_SQL.AppendWithComma(m_SQL.GetBitAs("F.FlagForDeletion", "FlagForDeletion", false), ref rv);
            }
            if (IncludeSelectField(EItemDetailField.FileExported))
            {
                m_SQL.AppendWithComma(m_SQL.GetBitAs("F.FileExported", "FileExported", false), ref rv);
            }
            if (IncludeSelectField(EItemDetailField.ImagesExported))
            {
                m_SQL.AppendWithComma(m_SQL.GetBitAs("F.ImagesExported", "ImagesExported", false), ref rv);
            }
            if (IncludeSelectField(EItemDetailField.HasImageInFile))
            {
                // The image lookup keys on the block's own id column. Image-duplicate rows are
                // joined on image hash and always read 1.
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma(FormatHasImageInFile("ReturnItemID"), ref rv);
                }
                else if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma(FormatHasImageInFile("CreditItemID"), ref rv);
                }
                else if (sqlOptions.IsForImageDuplicates)
                {
                    m_SQL.AppendWithComma("CAST(1 AS bit) AS HasImageInFile", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma(FormatHasImageInFile("ItemID"), ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.BundleAmount))
            {
                m_SQL.AppendWithComma("BC.TotalAmt AS BundleAmount", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.CashLetterAmount))
            {
                m_SQL.AppendWithComma("CC.TotalAmt AS CashLetterAmount", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.FileAmount))
            {
                m_SQL.AppendWithComma("FC.FileTotalAmt AS FileAmount", ref rv);
            }
            // The suspect status column appears only in multi-suspect mode and only when the block
            // asks for suspects. Credits select 0 in its place.
            if (IncludeSelectField(EItemDetailField.DuplicateSuspectStatus) && X9Settings.MultiSuspectMode
                && sqlOptions.IsForSuspects)
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("0 AS DuplicateSuspectStatus", ref rv);
                }
                else //(sqlOptions.IsForReturns || otherwise)
                {
                    m_SQL.AppendWithComma(m_SQL.GetSuspectStatusField(ESuspectType.Duplicate), ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.IsTheDuplicate))
            {
                if (sqlOptions.IsForItemDuplicates || sqlOptions.IsForImageDuplicates)
                {
                    // Reads 1 when the row is itself the matched I2 item. For example, I.ItemID 55
                    // paired with I2.ItemID 55 reads 1, and paired with 70 reads 0. The duplicate
                    // listing sorts and pages on this flag.
                    m_SQL.AppendWithComma("CAST((CASE I.ItemID WHEN I2.ItemID THEN 1 ELSE 0 END) AS bit) AS IsTheDuplicate", ref rv);
                }
                else if (sqlOptions.IsForReturns || sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IsTheDuplicate", ref rv);
                }
                else // otherwise
                {
                    // Plain item rows use the helper's duplicate test instead of an I2 comparison.
                    m_SQL.AppendWithComma($"CAST({m_SQL.IsItemDuplicate} AS bit) AS IsTheDuplicate", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.IngestedAsDuplicate))
            {
                if (sqlOptions.IsForReturns || sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IngestedAsDuplicate", ref rv);
                }
                else // otherwise
                {
                    m_SQL.AppendWithComma($"CAST({m_SQL.IsItemDuplicate} AS bit) AS IngestedAsDuplicate", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.IsMicrDuplicate))
            {
                if (sqlOptions.IsForReturns || sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IsMicrDuplicate", ref rv);
                }
                else // otherwise
                {
                    m_SQL.AppendWithComma($"CAST({m_SQL.IsMicrDuplicate} AS bit) AS IsMicrDuplicate", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.IsImageDuplicate))
            {
                if (sqlOptions.IsForReturns || sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IsImageDuplicate", ref rv);
                }
                else // otherwise
                {
                    m_SQL.AppendWithComma($"CAST({m_SQL.IsImageDuplicate} AS bit) AS IsImageDuplicate", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.OnUs))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS OnUs", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("I.OnUs", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.AuxOnUs))
            {
                if (sqlOptions.IsForReturns)
                {
                    // Return rows take aux on-us from the FindI33 aggregate over return addendum
                    // B, which GetFromClause joins only when AuxOnUs is requested.
                    m_SQL.AppendWithComma("FindI33.AuxOnUs", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("I.AuxOnUs", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.AccountNum))
            {
                m_SQL.AppendWithComma("I.AccountNum AS AccountNumber", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.CheckNum))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS CheckNumber", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("I.CheckNum AS CheckNumber", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.RoutingNum))
            {
                m_SQL.AppendWithComma("I.RoutingNum", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.CheckDigit))
            {
                m_SQL.AppendWithComma("I.CheckDigit", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.EPC))
            {
                m_SQL.AppendWithComma("I.EPC", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.SequenceNum))
            {
                m_SQL.AppendWithComma("I.SequenceNum AS SequenceNum", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.ItemAmount))
            {
                m_SQL.AppendWithComma("I.ItemAmt AS ItemAmount", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.ItemStatus))
            {
                if (sqlOptions.IsForCredits)
                {
                    // Credits select 0 so the status column keeps its int type across the UNION.
                    m_SQL.AppendWithComma("0 AS ItemStatusAsInt", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(COALESCE(I.ItemStatus, 0) AS int) AS ItemStatusAsInt", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.IngestedItemStatus))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("0 AS IngestedItemStatusAsInt", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(COALESCE(I.IngestedItemStatus, 0) AS int) AS IngestedItemStatusAsInt", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.MatchType))
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma("CAST(COALESCE(I.MatchType, 0) AS int) AS MatchType", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("0 as MatchType", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.OverdrawnStatus))
            {
                if (sqlOptions.IsForReturns)
                {
                    // A return with no account rows gets -1, the same value the other blocks
                    // select.
                    m_SQL.AppendWithComma("CAST(COALESCE(SumAccount.OverdrawnStatus, -1) AS int) AS OverdrawnStatus", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("-1 as OverdrawnStatus", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.ReturnError))
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma($"CAST({m_SQL.ItemStatusReturned} AS int) AS ReturnError", ref rv);
                }
                else if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("0 AS ReturnError", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("(CAST(I.ReturnError AS int)) AS ReturnError", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.ReturnReasonChar))
            {
                if (sqlOptions.IsForReturns)
                {
                    // Only a single non-blank character is passed on. Longer, empty or blank
                    // reasons become NULL, which PopulateReturnReasonText shows as "Not Set".
                    m_SQL.AppendWithComma("CASE WHEN LEN(I.ReturnReason)=1 AND I.ReturnReason <> ' ' THEN I.ReturnReason ELSE NULL END AS ReturnReasonChar", ref rv);
                }
                else if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("NULL AS ReturnReasonChar", ref rv);
                }
                //(sqlOptions.IsForItems || otherwise)
                else
                {   //marked for return reason; not reason code on the return. Also exclude Credit items
                    m_SQL.AppendWithComma("CASE WHEN LEN(I.MarkedForReturnReason)=1 AND I.MarkedForReturnReason <> ' ' THEN I.MarkedForReturnReason ELSE NULL END AS ReturnReasonChar", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.ReturnRoutingNum))
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma("I.RoutingNum AS ReturnRoutingNum", ref rv);
                }
                else if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS ReturnRoutingNum", ref rv);
                }
                else
                {
                    // GetFromClause also adds the FRB and BOFD addendum joins whenever
                    // ReturnRoutingNum is requested.
                    m_SQL.AppendWithComma($"{m_SQL.ReturnRoutingNum} AS ReturnRoutingNum", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.IsInvalidMarkedForReturn))
            {
                if (sqlOptions.IsForReturns || sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IsInvalidMarkedForReturn", ref rv);
                }
                else
                {
                    // dbo._fnInvalidMarkedForReturn receives the item status, the marked reason
                    // and the same return routing expression as the column above.
                    m_SQL.AppendWithComma($"dbo._fnInvalidMarkedForReturn(I.ItemStatus, I.MarkedForReturnReason, {m_SQL.ReturnRoutingNum}) AS IsInvalidMarkedForReturn", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.IsManualReturnRoutingNum))
            {
                if (sqlOptions.IsForReturns || sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IsManualReturnRoutingNum", ref rv);
                }
                else
                {
                    // The flag is 1 when a manual return routing number is present.
                    m_SQL.AppendWithComma("CAST((CASE WHEN I.ManualReturnRoutingNum IS NOT NULL THEN 1 ELSE 0 END) AS bit) AS IsManualReturnRoutingNum", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.BusinessDate))
            {
                m_SQL.AppendWithComma("B.BusinessDt AS BusinessDate", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.ECEInstitutionRoutingNum))
            {
                m_SQL.AppendWithComma("B.InstRoutingNum AS ECEInstitutionRoutingNum", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.LastUpdatedDateTime))
            {
                m_SQL.AppendWithComma("F.LastUpdatedDttm AS LastUpdatedDateTime", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.FileURL))
            {
                m_SQL.AppendWithComma("F.FileURL", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.FileName))
            {
                m_SQL.AppendWithComma("F.FileName", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.OriginRoutingNum))
            {
                m_SQL.AppendWithComma("F.OriginRoutingNum", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.PayorSequenceNum))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS PayorSequenceNum", ref rv);
                }
                else
                {
                    // Payor columns come from the Payor derived table that GetFromClause builds
                    // for returns and items. Credits have no such join and select '' instead.
                    m_SQL.AppendWithComma("Payor.EndorsingSeqNum AS PayorSequenceNum", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.PayorRoutingNum))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS PayorRoutingNum", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("Payor.EndorsingRoutingNum AS PayorRoutingNum", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.PayorBusinessDate))
            {
                if (sqlOptions.IsForCredits)
                {
                    // Credits select GetDate() so the column keeps a date type across the UNION.
                    m_SQL.AppendWithComma("GetDate() AS PayorBusinessDate", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("Payor.EndorsingBankDt AS PayorBusinessDate", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.FRBSequenceNum))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS FRBSequenceNum", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("FRB.EndorsingSeqNum AS FRBSequenceNum", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.FRBRoutingNum))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS FRBRoutingNum", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("FRB.EndorsingRoutingNum AS FRBRoutingNum", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.FRBBusinessDate))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("GetDate() AS FRBBusinessDate", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("FRB.EndorsingBankDt AS FRBBusinessDate", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.BOFDRoutingNum))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS BOFDRoutingNum", ref rv);
                }
                else
                {
                    // The unqualified BOFD columns resolve to the BOFD derived table, which
                    // GetFromClause joins for returns and items when one of the BOFD fields is
                    // requested.
                    m_SQL.AppendWithComma("BOFDRoutingNum", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.BOFDBusinessDate))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("GetDate() AS BOFDBusinessDate", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("BOFDBusinessDate", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.BOFDDepAccountNum))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS BOFDDepAccountNum", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("BOFDDepAccountNum", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.BOFDSequenceNum))
            {
                if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS BOFDSequenceNum", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("BOFDSequenceNum", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.PayorAddendumCID))
            {
                if (sqlOptions.IsForReturns || sqlOptions.IsForCredits)
                {
                    // The addendum C id exists only on the item form of the Payor join, so returns
                    // and credits select -1.
                    m_SQL.AppendWithComma("CAST(-1 as bigint) AS PayorAddendumCID", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("Payor.AddendCID AS PayorAddendumCID", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.CashLetterBusinessDate))
            {
                m_SQL.AppendWithComma("C.BusinessDt AS CashLetterBusinessDate", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.ReviewOrder))
            {
                // ReviewOrder is also a default sort key that GetItemDetailSQL always appends.
                m_SQL.AppendWithComma("ReviewOrder", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.ItemAdjustmentStatus))
            {
                m_SQL.AppendWithComma("CAST(GL.ItemAdjustmentStatus as int) AS ItemAdjustmentStatus", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.MakerName))
            {
                m_SQL.AppendWithComma("MakerName", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.PayeeName))
            {
                if (sqlOptions.IsForReturns)
                {
                    // Return rows without a payee name fall back to MAX(FullName) over the
                    // return's accounts from SumAccount.
                    m_SQL.AppendWithComma("COALESCE(PayeeName, SumAccount.FullName) AS PayeeName", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("PayeeName", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.IsSplitPaymentSuspect))
            {
                m_SQL.AppendWithComma("IsSplitPaymentSuspect", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.IsActive))
            {
                m_SQL.AppendWithComma($"{m_SQL.IsActiveField} as IsActive", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.CheckDate))
            {
                m_SQL.AppendWithComma("CheckDate", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.DepositDate))
            {
                m_SQL.AppendWithComma("DepositDate", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.HoldDateTime))
            {
                m_SQL.AppendWithComma("HoldDateTime", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.HoldReleaseDateTime))
            {
                m_SQL.AppendWithComma("HoldReleaseDateTime", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.IrdPrintDateTime))
            {
                m_SQL.AppendWithComma("IrdPrintDateTime", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.IsSplit))
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma($"{IsSplitField} as IsSplit", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(0 as bit) as IsSplit", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.NumAccounts))
            {
                if (sqlOptions.IsForReturns)
                {
                    // SumAccount is a left join, so a return with no account rows reads NULL here
                    // rather than 0.
                    m_SQL.AppendWithComma("SumAccount.NumAccounts", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(0 as int) as NumAccounts", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.IsClosed))
            {
                if (sqlOptions.IsForReturns)
                {
                    // SumAccount is joined for returns whenever IsClosed is requested, which the
                    // helper's expression relies on.
                    m_SQL.AppendWithComma($"{m_SQL.IsClosed} as IsClosed", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(0 as bit) as IsClosed", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.CloseStatus))
            {
                // CloseStatus brings ClosedDateTime with it, and a NULL status reads as 0.
                m_SQL.AppendWithComma("CAST(COALESCE(X.CloseStatus, 0) AS int) AS CloseStatus", ref rv);
                m_SQL.AppendWithComma("X.ClosedDateTime", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.NumLetters))
            {
                if (sqlOptions.IsForReturns)
                {
                    // SumLetter and SumPostingNote are left joins, so a return with no letters or
                    // notes reads NULL, while other blocks select 0.
                    m_SQL.AppendWithComma("SumLetter.NumLetters", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(0 as int) as NumLetters", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.NumPostingNotes))
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithComma("SumPostingNote.NumPostingNotes", ref rv);
                }
                else
                {
                    m_SQL.AppendWithComma("CAST(0 as int) as NumPostingNotes", ref rv);
                }
            }
            if (IncludeSelectField(EItemDetailField.IsPaperCapture))
            {
                m_SQL.AppendWithComma("X.IsPaperCapture", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.PaperCaptureFileName))
            {
                m_SQL.AppendWithComma("X.PaperCaptureFileName", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.PaperCaptureSourceGL))
            {
                m_SQL.AppendWithComma("X.PaperCaptureSourceGL", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.PaperCaptureGenLetter))
            {
                m_SQL.AppendWithComma("X.PaperCaptureGenLetter", ref rv);
            }
            if (IncludeSelectField(EItemDetailField.ECERoutingNum))
            {
                m_SQL.AppendWithComma("C.ECERoutingNum", ref rv);
            }

            // RecordedDateTime is always selected and closes the list. It is the item's recorded
            // time, or the file's received time when that is NULL. The duplicate listing sorts on
            // the same expression.
            m_SQL.AppendWithNoComma("COALESCE(I.RecordedDateTime, F.RecdDttm) AS RecordedDateTime", ref rv);

            return rv.ToString();
        }

        protected override string GetFromClause(List<BaseCriteriaP<EItemDetailField>> criteria, object options)
        {
            // Builds the FROM and joins for one block. Criteria, which are null on the duplicate
            // path, only decide the addendum and log joins. The joins that back GetSelectFields'
            // columns are added under the same IncludeSelectField tests and block flags that
            // choose those columns.
            bool bIncludeAddendaReturns = false;
            bool bIncludeAddendaX = false;
            bool bIncludeDBLog = false;
            var sqlOptions = (ItemDetailSQLParms)options;
            bool bCountDuplicates = (sqlOptions.IsForItemDuplicates || sqlOptions.IsForImageDuplicates) && sqlOptions.IsForCount;

            if (criteria != null)
                foreach (ItemDetailCriteriaP c in criteria)
                {
                    // Criteria on addendum A, addendum C or log tables pull in joins aliased AA,
                    // AC and L for their WHERE tests.
                    if (c.DbTable == EDbTable.AddendumA)
                        bIncludeAddendaReturns = true;

                    if (c.DbTable == EDbTable.AddendumC)
                        bIncludeAddendaX = true;

                    if (c.DbTable == EDbTable.DBLog)
                        bIncludeDBLog = true;
                }

            var result = new StringBuilder();
            result.Append("FROM ");
            // In multi-suspect mode the suspect tables come with IsForSuspects, as the select's suspect status reads them.
            result.Append(m_SQL.GetItemTableAndInnerJoins(sqlOptions.IsForReturns, sqlOptions.IsForCredits, 
                sqlOptions.IsForImageDuplicates, sqlOptions.IsForSuspects, true));

            if (sqlOptions.IsForItemDuplicates)
            {
                // MICR subquery: items with IsMicrDuplicate set within the scope {0} = {1}, newest
                // first, joined back on routing, on-us and aux on-us. TOP 999999 lets SQL Server
                // accept the ORDER BY inside a derived table. COALESCE makes two NULL aux on-us
                // values match as 0.
                m_SQL.AppendWithNoComma("INNER JOIN (SELECT TOP 999999 I.ItemId, IXRoutingNum, IXOnUs, IXAuxOnUs FROM", ref result);
                m_SQL.AppendItemTableAndInnerJoins(false, sqlOptions.IsForCredits, false, false, 9, sqlOptions.IsForItemDuplicates, ref result);
                m_SQL.AppendWithNoComma("         WHERE", ref result);
                // These literal {0} and {1} become the scoping column and id when
                // GetDupItemDetailFromClause runs the finished text through string.Format. Any
                // other brace in text built for that path would break the call.
                m_SQL.AppendWithNoComma("             IsMicrDuplicate=1 AND {0} = {1} ORDER BY I.ItemID DESC)", ref result);
                m_SQL.AppendWithNoComma("\t\tAS I2 ON I2.IXRoutingNum = I.IXRoutingNum AND I2.IXOnUs = I.IXOnUs AND ", ref result);
                m_SQL.AppendWithNoComma("           COALESCE(I2.IXAuxOnUs, 0) = COALESCE(I.IXAuxOnUs, 0) ", ref result);
            }
            else if (sqlOptions.IsForImageDuplicates)
            {
                // The image subquery takes four times ProcTop rows. It takes MaxTop once ProcTop
                // reaches a quarter of MaxTop, and always MaxTop when counting. For example, with
                // MaxTop 1000, ProcTop 100 gives 400 and ProcTop 300 gives 1000.
                int top = QueryOptions.ProcTop >= (QueryOptions.MaxTop / 4) || sqlOptions.IsForCount	//we don't want the Count to list only a portion of the duplicates
                    ? QueryOptions.MaxTop
                    : QueryOptions.ProcTop * 4;
                m_SQL.AppendWithNoComma($"INNER JOIN (SELECT TOP ({top}) I.ItemID, ImageDataHash, IXImageDataHash FROM", ref result);
                m_SQL.AppendItemTableAndInnerJoins(false, sqlOptions.IsForCredits, true, false, 9, sqlOptions.IsForItemDuplicates, ref result);
                m_SQL.AppendWithNoComma("         WHERE", ref result);
                // Only image-duplicate rows with ViewSideIndicator '0' in the same {0} = {1} scope
                // are kept. They are joined back on both image hash columns of I52.
                m_SQL.AppendWithNoComma("             IsImageDuplicate=1 AND I50.ViewSideIndicator='0' AND {0} = {1})", ref result);
                m_SQL.AppendWithNoComma("\t\tAS I2 ON I2.IXImageDataHash = I52.IXImageDataHash AND I2.ImageDataHash = I52.ImageDataHash", ref result);
            }

            if (sqlOptions.IsForReturns)
            {
                // Returns track reservation by ReturnItemID.
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _InUse AS INUSE ON INUSE.ReturnItemID = I.ReturnItemID", ref result);
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.PayorSequenceNum, EItemDetailField.PayorRoutingNum }))
                {
                    // Payor is the return addendum D row with the highest id for the return.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(RetAddendDID) AS RetAddendDID, ReturnItemID FROM _X937_35_ReturnAddendumD GROUP BY ReturnItemId) AS FindPayor ON FindPayor.ReturnItemID = I.ReturnItemID", ref result);
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT RetAddendDID, EndorsingSeqNum, EndorsingRoutingNum, EndorsingBankDt  FROM _X937_35_ReturnAddendumD) AS Payor ON Payor.RetAddendDID = FindPayor.RetAddendDID", ref result);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.FRBSequenceNum, EItemDetailField.FRBRoutingNum }))
                {
                    // FRB is the addendum D id one below the highest, or NULL when the return has
                    // only one such row. For example, ids 40, 41, 42 give 41. A lone 42 gives
                    // MAX-1 = 41, which is below MIN 42, so the id is NULL and the FRB columns
                    // read NULL.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ((CASE WHEN (MAX(RetAddendDID)-1) >= MIN(RetAddendDID) THEN MAX(RetAddendDID)-1 ELSE NULL END) ) AS RetAddendDID, ReturnItemID FROM _X937_35_ReturnAddendumD GROUP BY ReturnItemId) AS FindFRB ON FindFRB.ReturnItemID = I.ReturnItemID", ref result);
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT RetAddendDID, EndorsingSeqNum, EndorsingRoutingNum, EndorsingBankDt  FROM _X937_35_ReturnAddendumD) AS FRB ON FRB.RetAddendDID = FindFRB.RetAddendDID", ref result);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.BOFDSequenceNum, EItemDetailField.BOFDRoutingNum,
                    EItemDetailField.BOFDBusinessDate, EItemDetailField.BOFDDepAccountNum }))
                {
                    // BOFD is the return addendum A row with the highest id, with its business
                    // date cast to DateTime.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(RetAddendAID) AS RetAddendAID, ReturnItemID AS ReturnItemID FROM _X937_32_ReturnAddendumA GROUP BY ReturnItemId) AS FindI32 ON FindI32.ReturnItemID = I.ReturnItemID", ref result);
                    m_SQL.AppendWithNoComma($"LEFT OUTER JOIN (SELECT RetAddendAID, BOFDSequenceNum, BOFDRoutingNum, CAST(BOFDBusinessDate AS DateTime) AS BOFDBusinessDate, BOFDDepAccountNum  FROM _X937_32_ReturnAddendumA) AS BOFD ON BOFD.RetAddendAID = FindI32.RetAddendAID", ref result);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.AuxOnUs }))
                {
                    // Aux on-us is the MAX over the return's addendum B rows.
                    m_SQL.AppendWithNoComma($"LEFT OUTER JOIN (SELECT MAX(AuxOnUs) AS AuxOnUs, ReturnItemID AS ReturnItemID FROM _X937_33_ReturnAddendumB GROUP BY ReturnItemId) AS FindI33 ON FindI33.ReturnItemID = I.ReturnItemID", ref result);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ItemAdjustmentStatus }))
                {
                    // Adjustment status is the lowest AdjStatus among the return's non-batch
                    // adjustments.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ReturnItemID, MIN(AdjStatus) as ItemAdjustmentStatus FROM _ItemAdjustment WHERE IsBatch=0 GROUP BY ReturnItemID) AS GL ON GL.ReturnItemID = I.ReturnItemID", ref result);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.IsSplit, EItemDetailField.NumAccounts, EItemDetailField.IsClosed, EItemDetailField.PayeeName, EItemDetailField.OverdrawnStatus }))
                {
                    // Builds one aggregate row per return over _ItemAccount: account count, lowest
                    // split close status, highest overdrawn status and MAX(FullName). IsClosed is
                    // 1 when the lowest split close status is above 0, that is, when every
                    // non-NULL status is above 0.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ReturnItemID, COUNT(ItemAccountID) As NumAccounts, MIN(SplitCloseStatus) AS MinSplitCloseStatus, MAX(OverdrawnStatus) AS OverdrawnStatus, MAX(FullName) AS FullName, CAST(CASE WHEN MIN(SplitCloseStatus) > 0 THEN 1 ELSE 0 END AS bit) AS IsClosed FROM _ItemAccount GROUP BY ReturnItemID) AS SumAccount ON SumAccount.ReturnItemID = I.ReturnItemID", ref result);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.NumLetters }))
                {
                    // Letters and posting notes are counted through the return's accounts in
                    // _ItemAccount.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ReturnItemID, COUNT(AccountLetterID) As NumLetters FROM _AccountLetter  L INNER JOIN _ItemAccount A ON A.ItemAccountID = L.ItemAccountID GROUP BY ReturnItemID) AS SumLetter on SumLetter.ReturnItemID = I.ReturnItemID", ref result);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.NumPostingNotes }))
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ReturnItemID, COUNT(AccountNoteID) As NumPostingNotes FROM _AccountNote N INNER JOIN _ItemAccount A ON A.ItemAccountID = N.ItemAccountID GROUP BY ReturnItemID) AS SumPostingNote on SumPostingNote.ReturnItemID = I.ReturnItemID", ref result);
                }
            }
            else if (!sqlOptions.IsForCredits)
            {
                if (!bCountDuplicates)
                {
                    // Forward items track reservation by ItemID.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _InUse AS INUSE ON INUSE.ItemID = I.ItemID", ref result);
                    if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.PayorSequenceNum, EItemDetailField.PayorRoutingNum }))
                    {
                        // Payor is the highest internal (IsInternal=1) addendum C row. FRB below
                        // is the highest non-internal one and is also joined for ReturnRoutingNum.
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(AddendCID) AS AddendCID, ItemID FROM _X937_28_AddendumC WHERE IsInternal=1 GROUP BY ItemId) AS FindPayor ON FindPayor.ItemID = I.ItemID", ref result);
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT AddendCID, EndorsingSeqNum, EndorsingRoutingNum, EndorsingBankDt  FROM _X937_28_AddendumC) AS Payor ON Payor.AddendCID = FindPayor.AddendCID", ref result);
                    }
                    if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.FRBSequenceNum, EItemDetailField.FRBRoutingNum,
                    EItemDetailField.ReturnRoutingNum }))
                    {
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(AddendCID) AS AddendCID, ItemID FROM _X937_28_AddendumC WHERE IsInternal=0 GROUP BY ItemId) AS FindFRB ON FindFRB.ItemID = I.ItemID", ref result);
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT AddendCID, EndorsingSeqNum, EndorsingRoutingNum, EndorsingBankDt  FROM _X937_28_AddendumC) AS FRB ON FRB.AddendCID = FindFRB.AddendCID", ref result);
                    }
                    if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.BOFDSequenceNum, EItemDetailField.BOFDRoutingNum,
                    EItemDetailField.BOFDBusinessDate, EItemDetailField.BOFDDepAccountNum, EItemDetailField.ReturnRoutingNum }))
                    {
                        // BOFD is the highest-id addendum A row, with its columns renamed to the
                        // names the return form uses.
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(AddendAID) AS AddendAID, ItemID AS ItemID FROM _X937_26_AddendumA GROUP BY ItemId) AS FindI26 ON FindI26.ItemID = I.ItemID", ref result);
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT AddendAID, BOFDSeqNum AS BOFDSequenceNum, BOFDRoutingNum, BOFDBusinessDt AS BOFDBusinessDate, BOFDDepAccntNum AS BOFDDepAccountNum FROM _X937_26_AddendumA) AS BOFD ON BOFD.AddendAID = FindI26.AddendAID", ref result);
                    }
                    if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ItemAdjustmentStatus }))
                    {
                        // Lowest AdjStatus per item, without the batch filter used for returns.
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ItemID, MIN(AdjStatus) as ItemAdjustmentStatus FROM _ItemAdjustment Group by ItemID) AS GL ON GL.ItemID = I.ItemID", ref result);
                    }
                }
            }
            else
            {
                // Credits always get their in-use and adjustment joins, keyed on CreditItemID.
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _InUse AS INUSE ON INUSE.CreditItemID = I.CreditItemID", ref result);
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT CreditItemID, MIN(AdjStatus) as ItemAdjustmentStatus FROM _ItemAdjustment Group by CreditItemID) AS GL ON GL.CreditItemID = I.CreditItemID", ref result);
            }

            if (!bCountDuplicates)
            {
                // U and IU are joined unless counting duplicates. IU reads INUSE, which every
                // non-count form joins above.
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS U ON U.UserID = I.UserID", ref result);
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS IU ON IU.UserID = INUSE.UserID", ref result);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.IrdPrintUserID, EItemDetailField.IrdPrintUserName }))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS IrdPrintU ON IrdPrintU.UserID = X.IrdPrintUserID", ref result);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.CloseUserID, EItemDetailField.CloseUserName }))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS CloseU ON CloseU.UserID = X.CloseUserID", ref result);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ProcessUserID, EItemDetailField.ProcessUserName }))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS ProcessU ON  ProcessU.UserID = X.ProcessUserID", ref result);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.AccessedByUserID, EItemDetailField.AccessedByUserName }))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS AccessedByU ON AccessedByU.UserID = X.AccessedByUserID", ref result);
            }

            if (!bCountDuplicates)
            {
                // The channel join follows ReturnDeposits_Routing_InReturns_OutForwards: the
                // item's channel when the setting is on, the file's channel otherwise.
                if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards == true)
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _Channel AS CH ON CH.ChannelID = I.ItemChannelID", ref result);
                }
                else
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _Channel AS CH ON CH.ChannelID = F.ChannelID", ref result);
                }
            }

            // Control-record totals for file, cash letter and bundle are joined only when that
            // amount is requested.
            if (IncludeSelectField(EItemDetailField.FileAmount))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_99_FileControl AS FC ON F.FileID = FC.FileID", ref result);
            }
            if (IncludeSelectField(EItemDetailField.CashLetterAmount))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_90_CashLetterControl AS CC ON C.CLID = CC.CLID", ref result);
            }
            if (IncludeSelectField(EItemDetailField.BundleAmount))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_70_BundleControl AS BC ON B.BundleID = BC.BundleID", ref result);
            }
            if (IncludeSelectField(EItemDetailField.IsActive))
            {
                // The ActiveCL sub-select from m_SQL backs the IsActive column.
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN " + m_SQL.ActiveCashLettersSubSelect + " ON ActiveCL.CLID = C.CLID", ref result);
            }

            if (bIncludeAddendaReturns)
            {
                // AA points at the return addendum A table for returns and at the item addendum A
                // table otherwise, so one criterion works in every block.
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_32_ReturnAddendumA AS AA ON I.ReturnItemID = AA.ReturnItemID", ref result);
                }
                else
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_26_AddendumA AS AA ON I.ItemID = AA.ItemID", ref result);
                }
            }

            if (bIncludeAddendaX)
            {
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_35_ReturnAddendumD AS AC ON I.ReturnItemID = AC.ReturnItemID", ref result);
                }
                else
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_28_AddendumC AS AC ON I.ItemID = AC.ItemID", ref result);
                }
            }

            if (bIncludeDBLog)
            {
                // The log join key follows the block: ReturnItemID, CreditItemID or ItemID.
                if (sqlOptions.IsForReturns)
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _DBLog AS L ON L.ReturnItemID = I.ReturnItemID", ref result);
                }
                else if (sqlOptions.IsForCredits)
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _DBLog AS L ON L.CreditItemID = I.CreditItemID", ref result);
                }
                else
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _DBLog AS L ON L.ItemID = I.ItemID", ref result);
                }
            }

            return result.ToString();
        }

        /// <summary>
        /// Maps the lookup kind to the column that scopes the duplicate search, then fills the {0}
        /// and {1} slots of the from clause. For example, CLID with nID 7 turns "{0} = {1}" into
        /// "C.CLID = 7". Any kind not listed falls back to F.FileID.
        /// </summary>
        private string GetDupItemDetailFromClause(EByID eBy, long? nID, ItemDetailSQLParms parms)
        {
            string byField;
            switch (eBy)
            {
                case EByID.ItemID:
                    byField = "I.ItemID";
                    break;
                case EByID.ReturnItemID:
                    byField = "I.ReturnItemID";
                    break;
                case EByID.BundleID:
                    byField = "B.BundleID";
                    break;
                case EByID.CLID:
                    byField = "C.CLID";
                    break;
                case EByID.FileID:
                default:
                    byField = "F.FileID";
                    break;
            }

            // Criteria are null here, so no addendum or log joins are added to the duplicate FROM.
            return string.Format(new StringBuilder(GetFromClause(null, parms)).ToString(), byField, nID);
        }

        protected override bool IsGrouped
        {
            get { return false; }
        }

        protected override bool IsDistinct
        {
            get { return false; }
        }

        /// <summary>
        /// Validate if there is enough criteria
        /// </summary>
        protected override void Validate(List<BaseCriteriaP<EItemDetailField>> criteria)
        {
            // Only an empty list fails, and the message reaches the caller as a plain Exception.
            if (criteria.Count == 0)
            {
                throw new Exception("No item criteria has been specified.");
            }
        }
    }
}
