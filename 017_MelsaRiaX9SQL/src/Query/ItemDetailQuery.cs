/*
 * Builds and runs SQL Server queries that return item detail rows for forward items, return items
 * and credits, and rows for duplicate items. GetItemDetailSQL reads the caller's criteria to
 * choose which of the three item kinds to query. It builds one SELECT per kind from
 * GetSelectFields and GetFromClause, joins them with AppendUNION and ends with an ORDER BY.
 * GetItemDetail runs that text and fills in the reason text, and CountItemDetail wraps it in a
 * COUNT. The duplicate methods build FROM text with {0}/{1}/{2} placeholders, which
 * GetDupItemDetailFromClause fills. An ItemDetailSQLParms instance, changed in place between
 * segments, steers both the column list and the join list, so the two must stay in step.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Data.Common;
using System.Text;


using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Query
{
    /*
     *  IMPORTANT! If you change any of the fields or columns do the following:
     * 
     *  1. Update the data code XXXr to fully collapse SQL joins
     */

    internal class ItemDetailQuery : BaseQueryWithCriteriaP<ItemDetail, EItemDetailField>
    {
        /// <summary>
        /// SQL expression that gives 1 when the outer query found an INUSE row for the item and 0
        /// when the left join found none. It only works when GetFromClause has added the INUSE
        /// join, which it does whenever a reserved field is selected.
        /// </summary>
        internal static string IsReservedField = "CAST((CASE WHEN INUSE.InUseID is NULL THEN 0 ELSE 1 END) AS bit)";
        /// <summary>
        /// SQL expression that gives 1 when the SumAccount subquery counted two or more account
        /// rows for a return, for example NumAccounts = 2 gives 1. A return with one account, or
        /// with none (NumAccounts NULL from the left join), gives 0. It is used only in the returns
        /// branch, where the SumAccount join exists.
        /// </summary>
        internal static string IsSplitField = "CAST(CASE WHEN SumAccount.NumAccounts > 1 THEN 1 ELSE 0 END as bit)";

        /// <summary>
        /// The five internal fields set here are the same ones GetItemDetailSQL works with outside
        /// the caller's column list. FileID, CLID and BundleID are probed to decide return or
        /// forward, and FileID, ReviewOrder and PickListRef are the trailing sort keys added to the
        /// order list.
        /// </summary>
        public ItemDetailQuery()
        {
            InternalFields = new List<EItemDetailField>() {
                            EItemDetailField.FileID,
                            EItemDetailField.BundleID,
                            EItemDetailField.CLID,
                            EItemDetailField.ReviewOrder,
                            EItemDetailField.PickListRef
                            };
        }

        #region GetItemDetail ----------------------------------------------------------

        /// <summary>
        /// Get a results list of item detail objects based on matching a list of item detail criterial objects
        /// </summary>
        /// <param name="conn">Database conn object</param>
        /// <param name="criteria">List of item detail criteria objects</param>
        /// <param name="eItemType">Type of item to select in the returned results</param>
        /// <param name="bIncludeCredits">If set true then fetch credit deposits that are tied to an item</param>
        public List<ItemDetail> GetItemDetail(ConnectionInfo conn, QueryOptions o, List<ItemDetailCriteria> criteria, EItemType eItemType, bool bIncludeCredits)
        {

            // Starts as an empty list, so a failure anywhere in building or running the query
            // returns an empty result rather than null. The error is only logged.
            List<ItemDetail> result = new List<ItemDetail>();
            DBLogger log = new DBLogger();
            try
            {
                // Fetch the SQL 
                object[] sqlParms;
                // bForCount is false here, so the built text carries its ORDER BY. sqlParms
                // receives whatever values the last generated WHERE clause produced.
                string sSQL = GetItemDetailSQL(conn, o, criteria, eItemType, bIncludeCredits, false, out sqlParms);
                log.TechyInfo = sSQL;
    
                // Rows come back as ItemDetail objects under the "ItemDetail" query name.
                // PopulateReturnReasonText must run after this call because it reads the
                // ReturnReasonChar column this SELECT produced.
                result = this.ExecuteQuery(sSQL, "ItemDetail", sqlParms);

                // Each row's reason text fields are derived from its ReturnReasonChar value.
                this.PopulateReturnReasonText(ref result);

            }
            catch (Exception ex)
            {
                // Also catches the exception Validate throws when no filter criteria remain, so an
                // empty or sort-only criteria list yields an empty list here.
                log.LogErrorMessage(ex, "Error getting item detail");
            }

            return result;
        }


        /// <summary>
        /// Count the number of item detail objects based on matching a list of item detail criterial objects
        /// </summary>
        /// <param name="criteria">List of item detail criteria objects</param>
        public Int64 CountItemDetail(ConnectionInfo conn, QueryOptions o, List<ItemDetailCriteria> criteria, EItemType eItemType, bool bIncludeCredits)
        {
            object[] sqlParms;
            // Fetch the SQL 
            string sSQL = GetItemDetailSQL(conn, o, criteria, eItemType, bIncludeCredits, true, out sqlParms);
            // The item SQL is built without ORDER BY because SQL Server rejects ORDER BY inside a
            // derived table without TOP. It is then wrapped as D and counted. For
            // EItemType.ForwardItem the text is "SELECT CAST(COUNT(D.ItemID) as bigint) AS NumRows
            // FROM (...) AS D". Any other type counts D.ReturnItemID, which the forward and credit
            // branches fill with -1 rather than NULL, so those rows are still counted.
            string sCountSQL = String.Format("SELECT CAST(COUNT(D.{0}) as bigint) AS NumRows FROM ({1}) AS D ", eItemType == EItemType.ForwardItem ? "ItemID" : "ReturnItemID", sSQL);

            // Unlike GetItemDetail there is no try/catch, so a Validate failure or a database
            // error reaches the caller.
            return ExecuteCountQuery(sCountSQL, "ItemDetail", sqlParms);
        }


        /// <summary>
        /// Put together the SQL needed to fetch item detail result records
        /// </summary>
        /// <remarks>
        /// Throws an exception if SQL is not built from the criteria objects passed in
        /// </remarks>
        /// <param name="conn"></param>
        /// <param name="criteria"></param>
        /// <param name="eItemType"></param>
        /// <param name="bIncludeCredits"></param>
        public string GetItemDetailSQL(ConnectionInfo conn, QueryOptions o, List<ItemDetailCriteria> criteria, EItemType eItemType, bool bIncludeCredits, bool bForCount, out object[] parametersOut)
        {

            // These options come from the configured connection string, not from conn. They are
            // used only for the DbFile lookups that decide whether a file, cash letter or bundle
            // id belongs to returns.
            SqlOptions so = DbCommon.GetOptions(X9Settings.ConnectionString);

            // Determine the item detail fields are for returns and for forwards
            // we walk the criteria list looking for field codes that only appear
            // in a returns or forward item detail

            bool bGenerateReturnSQL = true;
            // All three segments start enabled. Each criterion can only switch a segment off,
            // except that a FileID, CLID or BundleID value and the eItemType block below can turn
            // the return and forward flags back on.
            bool bGenerateForwardSQL = true;
            bool bGenerateCreditSQL = true;

            // These record whether the caller supplied FileID or PickListRef. If not, those fields
            // are added as sort keys after the loop, so they are not ordered on twice.
            bool bCriteriaIncludesFileID = false;
            bool bCriteriaHasPickListRef = false;

            // The criteria are copied into three lists. listFwd drives the forward and credit
            // WHERE clauses and every FROM clause. listRet drives the returns WHERE clause.
            // listCredits becomes the ORDER BY list and, unlike the other two, also keeps
            // sort-only criteria.
            List<BaseCriteriaP<EItemDetailField>> listFwd = new List<BaseCriteriaP<EItemDetailField>>();
            List<BaseCriteriaP<EItemDetailField>> listRet = new List<BaseCriteriaP<EItemDetailField>>();
            List<BaseCriteriaP<EItemDetailField>> listCredits = new List<BaseCriteriaP<EItemDetailField>>();


            // Each criterion in turn may rewrite its own WHERE format strings, probe the database
            // for its id, and switch off segments that cannot hold its field.
            foreach (ItemDetailCriteria c in criteria)
            {
                // Reset to -1 for each criterion. An id field only triggers a database probe when
                // its equal value parses to a positive number, so an empty, zero or non-numeric
                // value leaves the segment flags as they were.
                Int64 i64 = -1;

                // Hack for fixing up legacy field tags - you don't want to know!
                string sLegacy = "";
                // Maps the three letter fields to fixed column names on the X alias. The second
                // switch splices these names into the WHERE text for LetterType and
                // LetterPrintDateTime.
                switch (c.FieldTag)
                {
                    case EItemDetailField.LetterStatus: sLegacy = "LetterGenStatus_DEPRECATED"; break;
                    case EItemDetailField.LetterType: sLegacy = "LetterGenType_DEPRECATED"; break;
                    case EItemDetailField.LetterPrintDateTime: sLegacy = "LetterGenDateTime_DEPRECATED"; break;
                }

                // The letter fields are tested against the _AccountLetter rows reached through
                // _ItemAccount for the same ReturnItemID. The test is written as an EXISTS
                // subquery, so a return with several letters matches once rather than producing
                // one row per letter.
                switch (c.FieldTag)
                {
                    case EItemDetailField.LetterType:
                    case EItemDetailField.LetterStatus:
                    case EItemDetailField.LetterPrintDateTime:
                        {
                            string sExist = null;
                            if (c.FieldTag == EItemDetailField.LetterStatus)
                            {
                                sExist = "(EXISTS(SELECT L.AccountLetterID FROM _ItemAccount A INNER JOIN _AccountLetter L ON L.ItemAccountID = A.ItemAccountID WHERE ReturnItemID = I.ReturnItemID AND ";
                            }
                            else
                            {
                                // For LetterType the equal format becomes
                                // "(X.LetterGenType_DEPRECATED ={1} OR EXISTS(... AND {0} =
                                // {1}))", so the same value {1} is matched either against the old
                                // column on X or against any letter row.
                                sExist = "(X." + sLegacy + " ={1} OR EXISTS(SELECT L.AccountLetterID FROM _ItemAccount A INNER JOIN _AccountLetter L ON L.ItemAccountID = A.ItemAccountID WHERE ReturnItemID = I.ReturnItemID AND ";
                            }
                            c.WhereEqualFormatString = sExist + "{0} = {1}))";
                            // The Replace only changes text for LetterType and
                            // LetterPrintDateTime, where " ={1}" becomes " >={1}" (and " <={1}" on
                            // the next line), so the X column comparison follows the range. The
                            // LetterStatus text has no " ={1}", so it passes through unchanged.
                            c.WhereLowFormatString = sExist.Replace(" ={1}", " >={1}") + "{0} >= {1}))";
                            c.WhereHighFormatString = sExist.Replace(" ={1}", " <={1}") + "{0} <= {1}))";
                            break;
                        }
                    case EItemDetailField.LetterSubmitDateTime:
                    case EItemDetailField.LetterPrepDateTime:
                        {
                            // The submit and prep date fields have no X column to fall back on, so
                            // only the EXISTS test over letter rows is used, with =, >= and <= for
                            // the equal, low and high forms.
                            string sExist = "(EXISTS(SELECT L.AccountLetterID FROM _ItemAccount A INNER JOIN _AccountLetter L ON L.ItemAccountID = A.ItemAccountID WHERE ReturnItemID = I.ReturnItemID AND ";
                            c.WhereEqualFormatString = sExist + "{0} = {1}))";
                            c.WhereLowFormatString = sExist + "{0} >= {1}))";
                            c.WhereHighFormatString = sExist + "{0} <= {1}))";
                            break;
                        }
                }
       
                // Determine if a forward and return item detail is applicable based on the 
                // criteria set being higher level than return or forward items.
                //  e.g Cashletter, File, Bundle

                if (!String.IsNullOrEmpty(c.EqualValue))
                {
                    // Any value Convert.ToInt64 cannot parse, such as text or a number beyond the
                    // Int64 range, lands back at -1. The criterion is still used for filtering,
                    // but it triggers no return or forward probe.
                    try
                    {
                        i64 = Convert.ToInt64(c.EqualValue);
                    }
                    catch
                    {
                        i64 = -1;
                    }
                }

                // Do some things if the fie;d specifies a file id
                // If so then detirmine if the file id is a Forward or a Return file

                if (c.FieldTag == EItemDetailField.FileID)
                {
                    bCriteriaIncludesFileID = true;

                    // For example, a FileID criterion with EqualValue "42" calls
                    // DbFile.IsReturnFile(so, 42). A true result keeps only the return segment and
                    // a false one keeps only the forward segment. A later CLID or BundleID
                    // criterion can reverse this, because each probe overwrites both flags.
                    if (i64 > 0)
                    {
                        bGenerateReturnSQL = DbFile.IsReturnFile(so, i64);
                        bGenerateForwardSQL = !bGenerateReturnSQL;
                    }
                }

                // Check CL criteria
                if (c.FieldTag == EItemDetailField.CLID && i64 > 0)
                {
                    // Same probe as for files, made against the cash letter id. It decides between
                    // return and forward SQL when the caller filters by cash letter.
                    bGenerateReturnSQL = DbFile.IsReturnCL(so, i64);
                    bGenerateForwardSQL = !bGenerateReturnSQL;
                }

                // Check bundle criteria
                if (c.FieldTag == EItemDetailField.BundleID && i64 > 0)
                {
                    bGenerateReturnSQL = DbFile.IsReturnBundle(so, i64);
                    bGenerateForwardSQL = !bGenerateReturnSQL;
                }

                // Check pick list criteria
                if (c.FieldTag == EItemDetailField.PickListRef)
                {
                    // A caller-supplied pick list criterion stops the default PickListRef sort key
                    // from being added after the loop.
                    bCriteriaHasPickListRef = true;
                }

                // Don't allow the SQL generators to build addendum C extension tables
                c.SQLParms.IsForReturns = false;

                // Add this criteria to the forward list if it is not for a return
                if ((!c.SortFieldOnly))
                    listFwd.Add(c);

                // Add this criteria to the return list if it is not for a forward
                ItemDetailCriteria cr = new ItemDetailCriteria(c);

                // Only the copy in listCredits, which is later used for the ORDER BY, has its id
                // fields swapped for the matching name fields. Sorting by ChannelID, UserID,
                // AuditUserID, ProcessUserID, AccessedByUserID, IrdPrintUserID, CloseUserID or
                // ItemChannelID therefore orders by the short name or user name instead. The
                // filter lists keep the id fields.
                if (cr.FieldTag == EItemDetailField.ChannelID)
                    cr.FieldTag = EItemDetailField.ChannelShortName;
                if (cr.FieldTag == EItemDetailField.UserID)
                    cr.FieldTag = EItemDetailField.UserName;
                if (cr.FieldTag == EItemDetailField.AuditUserID)
                    cr.FieldTag = EItemDetailField.AuditUserName;
                if (cr.FieldTag == EItemDetailField.ProcessUserID)
                    cr.FieldTag = EItemDetailField.ProcessUserName;
                if (cr.FieldTag == EItemDetailField.AccessedByUserID)
                    cr.FieldTag = EItemDetailField.AccessedByUserName;
                if (cr.FieldTag == EItemDetailField.IrdPrintUserID)
                    cr.FieldTag = EItemDetailField.IrdPrintUserName;
                if (cr.FieldTag == EItemDetailField.CloseUserID)
                    cr.FieldTag = EItemDetailField.CloseUserName;
                if(cr.FieldTag == EItemDetailField.ItemChannelID)
                    cr.FieldTag = EItemDetailField.ItemChannelShortName;
                

                // Added even when the criterion is sort-only, so every field the caller asked to
                // order by reaches GetOrderByClause.
                listCredits.Add(cr);

                // A separate copy for the returns WHERE clause. Its IsForReturns flag is set to
                // true while the forward criterion keeps false, so the two lists can render the
                // same field differently.
                ItemDetailCriteria dc = new ItemDetailCriteria(c);
                dc.SQLParms.IsForReturns = true;
                if (!c.SortFieldOnly) 
                    listRet.Add(dc);

                // Determine if a criteria field is applicable only to returns or forwards1
                if (eItemType == EItemType.ReturnItem)
                {
                    // A fixed item type overrides, on every pass, any decision made by the id
                    // probes above. Only when eItemType is neither ReturnItem nor ForwardItem do
                    // the probes and the field switches below decide which segments are built.
                    bGenerateForwardSQL = false;
                    bGenerateCreditSQL = false;
                    bGenerateReturnSQL = true;
                }
                else if (eItemType == EItemType.ForwardItem)
                {
                    bGenerateForwardSQL = true;
                    bGenerateReturnSQL = false;
                    bGenerateCreditSQL = false;
                }
                else // else BOTH
                {
                    // In the mixed case a field found only on one kind of item removes the other
                    // segments. For example, a ReturnReason criterion clears both the forward and
                    // credit segments, while a CreditItemID criterion leaves only the credit
                    // segment.
                    switch (c.FieldTag)
                    {
                        // Forwards only - the fields only exist on forward items
                        // but not on returns
                        case EItemDetailField.ItemID:
                        case EItemDetailField.AuxOnUs:
                        case EItemDetailField.IngestedAsDuplicate:
                        case EItemDetailField.DuplicateItemDetected:
                        case EItemDetailField.DuplicateItemMarkedForReturn:
                        case EItemDetailField.DuplicateItemReturned:
                        case EItemDetailField.IsInvalidMarkedForReturn:
                        case EItemDetailField.MarkedForReturnReason:
                        case EItemDetailField.ManualReturnRoutingNum:
                        case EItemDetailField.ReturnDateTime:
                            {
                                bGenerateReturnSQL = false;
                                break;
                            }
                        case EItemDetailField.ReturnItemID:
                        case EItemDetailField.VendorIdentifier:
                        case EItemDetailField.ReturnReason:
                        case EItemDetailField.ReturnRef:
                            {
                                bGenerateForwardSQL = false;
                                bGenerateCreditSQL = false;
                                break;
                            }
                        case EItemDetailField.CreditItemID:
                            {
                                bGenerateReturnSQL = false;
                                bGenerateForwardSQL = false;
                                break;
                            }
                    }

                    // Fields that do not exist on credits
                    //
                    switch (c.FieldTag)
                    {
                        // Fields listed here have no matching data on credit rows, so filtering on
                        // any of them drops the credit segment. This switch sits inside the mixed
                        // branch because the fixed item types already turned credits off.
                        case EItemDetailField.ItemID:
                        case EItemDetailField.ReturnItemID:
                        case EItemDetailField.ItemStatus: // Gross but true.  Sorry.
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

                        // These appear only on forwards
                        case EItemDetailField.IngestedAsDuplicate:
                        case EItemDetailField.DuplicateItemDetected:
                        case EItemDetailField.DuplicateItemMarkedForReturn:
                        case EItemDetailField.DuplicateItemReturned:
                        case EItemDetailField.ItemMarkedForReturn:
                        case EItemDetailField.ItemReturned:
                        case EItemDetailField.IsInvalidMarkedForReturn:
                        case EItemDetailField.IngestedItemStatus:

                        case EItemDetailField.VendorIdentifier:

                        // Suspects TBD on returns
                        
                        case EItemDetailField.DuplicateSuspectStatus:
                        case EItemDetailField.MicrSuspectStatus:
                        case EItemDetailField.AmountSuspectStatus:
                        case EItemDetailField.IqaSuspectStatus:
                        case EItemDetailField.BofdSuspectStatus:
                        case EItemDetailField.OverdrawnStatus:
                        case EItemDetailField.PayorReturnReason:
                            {
                                bGenerateCreditSQL = false;
                                break;
                            }
                    }
                }
            }

            // The value "-1" with ascending order adds these as sort keys after the caller's own
            // criteria. ReviewOrder is always added; FileID and PickListRef are added only when
            // the caller did not supply them.
            if (!bCriteriaIncludesFileID)
                listCredits.Add(new ItemDetailCriteria(EItemDetailField.FileID, "-1", EFieldOrder.Ascending));

            listCredits.Add(new ItemDetailCriteria(EItemDetailField.ReviewOrder, "-1", EFieldOrder.Ascending));

            if (!bCriteriaHasPickListRef)
                listCredits.Add(new ItemDetailCriteria(EItemDetailField.PickListRef, "-1", EFieldOrder.Ascending));

            // Throws when listFwd is empty. That happens both for an empty criteria list and for
            // one made only of sort-only criteria, since those never enter listFwd.
            Validate(listFwd);

            // Each list is prepared separately because the three lists are independent copies and
            // feed different clauses.
            SetupInternalFields(listFwd);
            SetupInternalFields(listCredits);
            SetupInternalFields(listRet);

            // One options object serves all three segments and is changed in place before each
            // one. It starts in the forward state, and IsForSuspects stays true throughout, so
            // every branch is asked for the same suspect columns and the UNION branches line up.
            ItemDetailSQLParms sqlParms = new ItemDetailSQLParms();
            sqlParms.IsForItemDuplicates = false;
            sqlParms.IsForReturns = false;
            sqlParms.IsForImageDuplicates = false;
            sqlParms.IsForSuspects = true;
            sqlParms.IsForCredits = false;

            StringBuilder sSQL = new StringBuilder();

            List<object> sqlParams = new List<object>();
            // The forward segment uses listFwd for both its FROM and WHERE clauses. Its WHERE
            // values go into sqlParams, but a later segment's GetWhereClause call replaces that
            // list.
            if (bGenerateForwardSQL)
            {
                sSQL.Append(GetSelectClause(sqlParms));
                sSQL.Append("\n");
                sSQL.Append(GetFromClause(listFwd, sqlParms));
                sSQL.Append("\n");
                sSQL.Append(GetWhereClause(listFwd, out sqlParams));
            }


            // The returns segment switches the options to returns before building its SELECT. The
            // FROM clause is still built from listFwd, while the WHERE clause uses listRet, whose
            // criteria carry IsForReturns = true.
            if (bGenerateReturnSQL)
            {
                sqlParms.IsForReturns = true;
                sqlParms.IsForCredits = false;
                m_SQL.AppendUNION(ref sSQL);
                sSQL.Append(GetSelectClause(sqlParms));
                sSQL.Append("\n");
                sSQL.Append(GetFromClause(listFwd, sqlParms));
                sSQL.Append("\n");
                sSQL.Append(GetWhereClause(listRet, out sqlParams));
                sSQL.Append("\n");
            }

            // Credits are added only when the caller asked for them and no criterion or fixed item
            // type ruled them out. The non-short-circuit & here still requires both flags to be
            // true.
            if (bIncludeCredits & bGenerateCreditSQL)
            {
                sqlParms.IsForReturns = false;
                sqlParms.IsForCredits = true;
                m_SQL.AppendUNION(ref sSQL);
                sSQL.Append(GetSelectClause(sqlParms));
                sSQL.Append("\n");
                sSQL.Append(GetFromClause(listFwd, sqlParms));
                sSQL.Append("\n");
                sSQL.Append(GetWhereClause(listFwd, out sqlParams));
                sSQL.Append("\n");

            }


            // The ORDER BY is left off for counting because CountItemDetail puts this text inside
            // a derived table. The ORDER BY is built from listCredits, which includes the
            // sort-only criteria and the default sort keys.
            if (!bForCount)
            {
                sSQL.Append(GetOrderByClause(listCredits));
            }

            // Holds the values from the last GetWhereClause call made above; if no segment was
            // built the array is empty.
            parametersOut = sqlParams.ToArray();
            return sSQL.ToString();
        }

        #endregion


        #region GetReturnReasonText ----------------------------------------------------

        /// <summary>
        /// Fills the long and short reason text on each row from the first character of
        /// ReturnReasonChar, looked up through X9Settings. A row with no character, or whose long
        /// text comes back blank, gets "Not Set" in both fields. The ref list itself is never
        /// replaced; only its elements change.
        /// </summary>
        void PopulateReturnReasonText(ref List<ItemDetail> list)
        {
            DBLogger log = new DBLogger();
            try
            {
                foreach (var det in list)
                {
                    try
                    {
                        // Set for each item before the lookups, so an error logged for that item
                        // carries its forward and return ids.
                        log.TechyInfo = String.Format("ItemID:{0} ReturnItemID:{1}", det.ItemID, det.ReturnItemID);
                        // Only the first character is looked up. GetSelectFields already turns
                        // anything longer than one character, or a single space, into NULL, so
                        // such rows fall through to "Not Set" below.
                        det.ReturnReasonText = (det.ReturnReasonChar != null && det.ReturnReasonChar.Length > 0) ? X9Settings.GetReason(det.ReturnReasonChar[0], null) : "";
                        det.ReturnReasonShortText = (det.ReturnReasonChar != null && det.ReturnReasonChar.Length > 0) ? X9Settings.GetShortReason(det.ReturnReasonChar[0], null) : "";
                        // Only the long text is tested. When it is blank, the short text is
                        // overwritten too, even if GetShortReason returned something.
                        if (String.IsNullOrWhiteSpace(det.ReturnReasonText))
                        {
                            det.ReturnReasonText = "Not Set";
                            det.ReturnReasonShortText = "Not Set";
                        }
                        // Every row is given the same Fields collection from this query instance.
                        det.Fields = Fields;
                    }
                    catch (Exception e)
                    {
                        log.LogErrorMessage(e, "Unable to update return reason text in query item result");
                    }
                }

            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error updating return code text for query results");
            }
        }

        #endregion


        /// <summary>
        /// Used as the result callback for the duplicate listing; it pages through the rows by
        /// counting duplicate rows. Rows are kept once the running count of IsTheDuplicate rows
        /// reaches ProcStart, and the loop stops when that count passes ProcTop. With ProcStart 1
        /// and ProcTop 2 and rows ordered duplicate, original, duplicate, original, duplicate, the
        /// first four rows are kept (counts 1, 1, 2, 2) and the loop stops at the fifth, where the
        /// count becomes 3.
        /// </summary>
        protected List<ItemDetail> CopyResultsForDuplicates(IEnumerable<ItemDetail> fromlist)
        {
            List<ItemDetail> dupList = new List<ItemDetail>();
  
 
            // Without options set, a new QueryOptions is created and kept on the instance, so the
            // paging limits come from its defaults.
            if (this.QueryOptions == null)
                this.QueryOptions = new QueryOptions();

            int TotalRows = 0;
            int TotalDupReturned = 0;

            foreach (var det in fromlist)
            {
                TotalRows++;

                // The count rises before the limit checks, so a duplicate row that takes the count
                // past ProcTop is dropped and ends the loop. Rows before the first duplicate are
                // kept only when ProcStart is zero or less.
                if (det.IsTheDuplicate == true)
                    TotalDupReturned++;

                // Record count only for duplicates

                if (TotalDupReturned > this.QueryOptions.ProcTop)
                    break;

                // Kept rows share this query's Fields collection, as in PopulateReturnReasonText.
                if (TotalDupReturned >= this.QueryOptions.ProcStart)
                {
                    det.Fields = Fields;
                    dupList.Add(det);
                }
            }
            return dupList;
        }

        #region GetDuplicateItemDetail -------------------------------------------------

        /// <summary>
        /// Get a list of input and output duplicate items.
        /// </summary>
        /// <remarks>
        /// Both input and output items are returned.  The list of ItemDetail objects
        /// returned is orderd by the DuplicateItemID field hence items are grouped by
        /// duplicates.  The first duplicate item is the original as this is how the
        /// duplicate logic was designed - original first, duplicate last.
        /// </remarks>
        /// <param name="eBy"></param>
        /// <param name="nID"></param>
        public List<ItemDetail> GetDuplicateItemDetail(EByID eBy, long? nID, DateTime? day)
        {  

            // One options object is reused and changed between the segments. It starts with
            // MICR-field matching, with suspect columns only in multi-suspect mode, and with
            // day-range filtering whenever a day is given.
            ItemDetailSQLParms parms = new ItemDetailSQLParms();

            parms.IsForItemDuplicates = true;
            parms.IsForSuspects = X9Settings.MultiSuspectMode;
            parms.IsByDay = day.HasValue;

            StringBuilder SQL = new StringBuilder();

            // GetSelectFields returns only the column list, so the SELECT keyword is written here.
            // GetDupItemDetailFromClause then supplies the matching FROM text with the id or day
            // already filled in.
            SQL.Append("SELECT ");
            SQL.Append(GetSelectFields(parms));
            SQL.Append("\n");
            SQL.Append(GetDupItemDetailFromClause(eBy, nID, day, parms));
            SQL.Append("\n");

            // AppendUNION joins the MICR-match SELECT to the image-match SELECT that follows. Both
            // use the same column list logic, so they yield the same columns.
            m_SQL.AppendUNION(ref SQL);

            // Image based duplicates

            parms.IsForImageDuplicates = true;
            // Swapping the two flags before the second SELECT switches GetFromClause to the
            // image-hash subquery and GetSelectFields to image-based values, such as
            // HasImageInFile fixed at 1.
            parms.IsForItemDuplicates = false;
            SQL.Append("SELECT ");
            SQL.Append(GetSelectFields(parms));
            SQL.Append("\n");
            SQL.Append(GetDupItemDetailFromClause(eBy, nID, day, parms));
            SQL.Append("\n");

            // A third segment is added only in this system mode and only when looking up a single
            // forward item. It lists return items whose MatchItemId equals nID, with
            // DuplicateItemID taken from I.MatchItemID.
            if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards && eBy == EByID.ItemID)
            {

                m_SQL.AppendUNION(ref SQL);
                parms.IsForReturns = true;
                parms.IsForImageDuplicates = false;
                parms.IsForItemDuplicates = false;
                parms.IsForReturnItemDuplicates = true;

                SQL.Append("SELECT  ");
                SQL.Append(GetSelectFields(parms));
                SQL.Append("\n");
                SQL.Append(GetDupItemDetailFromClause(eBy, nID, day, parms));
                // nID is written into the text directly. A null nID formats as an empty string,
                // which leaves "WHERE I.MatchItemId=" with no value.
                SQL.AppendFormat("\nWHERE I.MatchItemId={0}", nID);
                SQL.Append("\n");
            }


            // In this mode rows are ordered newest first by recorded time. Otherwise rows are
            // grouped by DuplicateItemId, and IsTheDuplicate DESC puts the flagged row ahead of
            // the rows it matched, the order CopyResultsForDuplicates counts on.
            if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                m_SQL.AppendWithNoComma("ORDER BY COALESCE(I.RecordedDateTime, F.RecdDttm) desc", ref SQL);
            else
                m_SQL.AppendWithNoComma("ORDER BY DuplicateItemId DESC, IsTheDuplicate DESC, I.ItemID DESC", ref SQL);


            // Lookups by a single item or return item return every matching row, with no paging
            // callback and no reason text filled in. All other lookups go through
            // CopyResultsForDuplicates and then get their reason text.
            if (eBy == EByID.ItemID || eBy == EByID.ReturnItemID)
            {
                // Used internally for item-to-item compare
                return ExecuteQuery(SQL.ToString(), String.Format("DuplicateItemDetail{0}", eBy.ToString(), false)); 
            }

            // Used extermally for front-end duplicates listing
            List<ItemDetail> result = ExecuteQuery(SQL.ToString(), String.Format("DuplicateItemDetail{0}", eBy.ToString()), CopyResultsForDuplicates);

            // Reason text is filled only on the paged rows that CopyResultsForDuplicates kept.
            this.PopulateReturnReasonText(ref result);

            return result;
        }


        /// <summary>
        /// Count the number of duplicate items satisfying the EByID of ItemID (only !!!) constraint
        /// Also provide a wrapper around the criteria type query method so that this class
        /// efficiently can be used to count items during the wizard operation
        /// </summary>
        /// <param name="eBy"></param>
        /// <param name="nID"></param>
        public Int64 CountDuplicateItemDetail(EByID eBy, long? nID, DateTime? day)
        {

            // Input items, then output items

            List<object> sqlParms = new List<object>();

            // nID is passed as a query parameter here when it is given (a null one has no type),
            // but the FROM text also has nID formatted into it by GetDupItemDetailFromClause.
            if (nID.HasValue)
                sqlParms.Add(nID);

            // Input items, then output items

            ItemDetailSQLParms parms = new ItemDetailSQLParms();

            // IsForCount makes GetFromClause leave out the forward lookup, user and channel joins.
            // It also makes the image-hash subquery take MaxTop rows rather than a share tied to
            // ProcTop.
            parms.IsForItemDuplicates = true;
            parms.IsForSuspects = X9Settings.MultiSuspectMode;
            parms.IsForCount = true;
            parms.IsByDay = day.HasValue;

            StringBuilder SQL = new StringBuilder();

            // Only the two ids needed to pair items are selected. The MICR and image pairs are
            // wrapped in a derived table named Both, and ItemID is counted across it.
            SQL.Append("SELECT CAST(COUNT(ItemID) as bigint) as NumRows FROM ( \n");
            SQL.Append("SELECT I.ItemID, I2.ItemID AS DuplicateItemID \n");
            SQL.Append(GetDupItemDetailFromClause(eBy, nID, day, parms));
            SQL.Append("\n");

            // The same two-branch shape as GetDuplicateItemDetail, without the return-item branch,
            // so the count covers only MICR and image matches.
            m_SQL.AppendUNION(ref SQL);

            // Image based duplicates
            parms.IsForImageDuplicates = true;
            parms.IsForItemDuplicates = false;
            SQL.Append("SELECT I.ItemID, I2.ItemID AS DuplicateItemID \n");
            SQL.Append(GetDupItemDetailFromClause(eBy, nID, day, parms));
            // The derived table closes after the second FROM text. That text must end without its
            // own ORDER BY, which the image subquery never adds.
            SQL.Append("\n) Both");

            // Any database error here reaches the caller.
            return ExecuteCountQuery(SQL.ToString(), "CountDuplicateItemDetail", sqlParms.ToArray());
        }

        #endregion


        #region Fields, From, Where --------------------------------------------------

        string FormatHasImageInFile(string sItemId)
        {
            var sRet =
                String.Format("CAST(CASE WHEN (SELECT COUNT(ImgDetailID) FROM _X937_50_ImageViewDetails WHERE {0}=I.{0}) > 0 THEN 1 ELSE 0 END AS bit) AS HasImageInFile",
                    sItemId
                    );
            return sRet;

        }

        /// <param name="options">
        /// Instance of ItemDetailSQLParms class which holds a set of
        /// properties that configure the returned select columns based on code requirements
        /// </param>
        protected override string GetSelectFields(object options)
        {
            // Columns are emitted in a fixed order, and each one depends only on whether the field
            // is selected, plus a few flags that stay the same within one query. Every UNION
            // branch therefore yields the same column count and order, with constants such as
            // CAST(-1 as bigint), '' or 0 standing in where a branch has no data. Any new field
            // must add a value for every branch at the same position.
            ItemDetailSQLParms sqlParms = (ItemDetailSQLParms)options;
            StringBuilder SQL = new StringBuilder();

            // Items

            if (IncludeSelectField(EItemDetailField.ItemID))
            {
                // Return and credit rows get -1 in place of ItemID. ReturnItemID and CreditItemID
                // below use the same rule, so each row carries one real id and -1 in the other
                // two.
                if (sqlParms.IsForReturns || sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("CAST(-1 as bigint) AS ItemID",               ref SQL);
                else
                    m_SQL.AppendWithComma("I.ItemID",                                   ref SQL);
            }

            // Duplicate Item

            if (IncludeSelectField(EItemDetailField.DuplicateItemID))
            {
                // This column appears only in duplicate queries, with both item and image branches
                // reading I2. The return-item branch reads MatchItemID instead, so all three
                // duplicate branches still emit one DuplicateItemID column.
                if (sqlParms.IsForItemDuplicates || sqlParms.IsForImageDuplicates)
                    m_SQL.AppendWithComma("I2.ItemID AS DuplicateItemID",               ref SQL);
                if (sqlParms.IsForReturnItemDuplicates)
                    m_SQL.AppendWithComma("I.MatchItemID AS DuplicateItemID", ref SQL);
            }

            // Returns

            if (IncludeSelectField(EItemDetailField.ReturnItemID))
            {
                // Only the returns branch has a real ReturnItemID; the others give -1, which
                // CountItemDetail still counts because -1 is not NULL.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("I.ReturnItemID AS ReturnItemID",             ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(-1 as bigint) AS ReturnItemID",         ref SQL);
            }

            // Credits

            if (IncludeSelectField(EItemDetailField.CreditItemID))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("I.CreditItemID AS CreditItemID", ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(-1 as bigint) AS CreditItemID", ref SQL);
            }

            // Pick List
            if (IncludeSelectField(EItemDetailField.PickListRef))
            {
                m_SQL.AppendWithComma("I.PickListRef", ref SQL);
            }

            // Users

            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.UserID, EItemDetailField.UserName }))
            {
                // Both columns are emitted if either field is selected, because GetFromClause
                // joins _User as U on the same condition.
                m_SQL.AppendWithComma("I.UserID",  ref SQL);
                m_SQL.AppendWithComma("U.UserName",ref SQL);
            }

            // These columns read the INUSE and IU aliases, which GetFromClause joins for each item
            // kind on the same reserved-field test.
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ReservedUserID, EItemDetailField.ReservedUserName, EItemDetailField.IsReserved }))
            {
                m_SQL.AppendWithComma("INUSE.UserID AS ReservedUserID",             ref SQL);
                m_SQL.AppendWithComma("IU.UserName AS ReservedUserName",            ref SQL);
            }

            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.IrdPrintUserID, EItemDetailField.IrdPrintUserName }))
            {
                m_SQL.AppendWithComma("X.IrdPrintUserID",                           ref SQL);
                m_SQL.AppendWithComma("IrdPrintU.UserName AS IrdPrintUserName",     ref SQL);
            }

            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.CloseUserID, EItemDetailField.CloseUserName }))
            {
                m_SQL.AppendWithComma("X.CloseUserID",                              ref SQL);
                m_SQL.AppendWithComma("CloseU.UserName AS CloseUserName",           ref SQL);
            }

            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ProcessUserID, EItemDetailField.ProcessUserName }))
            {
                m_SQL.AppendWithComma("X.ProcessUserID",                            ref SQL);
                m_SQL.AppendWithComma("ProcessU.UserName AS ProcessUserName",       ref SQL);
            }


            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.AccessedByUserID, EItemDetailField.AccessedByUserName }))
            {
                m_SQL.AppendWithComma("X.AccessedByUserID",                         ref SQL);
                m_SQL.AppendWithComma("AccessedByU.UserName AS AccessedByUserName", ref SQL);
            }

            // Reserved
            if (IncludeSelectField(EItemDetailField.IsReserved))
            {
                // Uses IsReservedField, so the value is 1 only when an _InUse row was found for
                // the item.
                m_SQL.AppendWithComma(String.Format("{0} as IsReserved", IsReservedField),ref SQL);
            }

            // Bundles

            if (IncludeSelectField(EItemDetailField.BundleID))
            {
                m_SQL.AppendWithComma("B.BundleID", ref SQL);
            }

            // Cash Letters

            if (IncludeSelectField(EItemDetailField.CLID))
            {
                m_SQL.AppendWithComma("C.CLID", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.X9BundleID))
            {
                m_SQL.AppendWithComma("X937BundleID AS X9BundleID",                 ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.X9CashLetterID))
            {
                m_SQL.AppendWithComma("CashLetterID AS X9CashLetterID",             ref SQL);
            }

            // Files

            if (IncludeSelectField(EItemDetailField.FileID))
            {
                m_SQL.AppendWithComma("F.FileID", ref SQL);
            }

            // Channels

            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ItemChannelID, EItemDetailField.ItemChannelShortName }))
            {
                m_SQL.AppendWithComma("F.ChannelID", ref SQL);
                m_SQL.AppendWithComma("I.ItemChannelID", ref SQL);
                // Items with no matching channel row get the short name '000' rather than NULL.
                m_SQL.AppendWithComma("CASE WHEN CH.ShortName IS NULL THEN '000' ELSE CH.ShortName END AS ItemChannelShortName", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.ItemCategoryID))
            {
                m_SQL.AppendWithComma("I.ItemCategoryID", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.OriginalItemCategoryID))
            {
                m_SQL.AppendWithComma("I.OriginalItemCategoryID", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.PreviousItemCategoryID))
            {
                m_SQL.AppendWithComma("I.PreviousItemCategoryID", ref SQL);
            }

            // This column is emitted only in the ReturnDeposits routing system mode. Because the
            // mode is the same for every branch of one query, the UNION branches still line up.
            if (IncludeSelectField(EItemDetailField.LastSplitCategoryID) && X9Settings.SystemMode == ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards)
            {
                m_SQL.AppendWithComma("X.LastSplitCategoryID", ref SQL);
            }
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.PaperCaptureUserID, EItemDetailField.PaperCaptureUserName }))
            {
                m_SQL.AppendWithComma("X.PaperCaptureUserID", ref SQL);
                m_SQL.AppendWithComma("PaperCaptureU.UserName AS PaperCaptureUserName", ref SQL);
            }

            // Routing Type

            if (IncludeSelectField(EItemDetailField.RoutingRule))
            {
                // A NULL RoutingRule becomes 0, and RoutedDateTime is always emitted together with
                // it.
                m_SQL.AppendWithComma("CAST(COALESCE(I.RoutingRule, 0) as int) AS RoutingRule", ref SQL);
                m_SQL.AppendWithComma("RoutedDateTime", ref SQL);
            }

            // Return Status

            if (IncludeSelectField(EItemDetailField.ReturnStatus))
            {
                // Only returns carry a ReturnStatus, with NULL mapped to 0; forwards and credits
                // always get 0.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("CAST(COALESCE(I.ReturnStatus, 0) as int) AS ReturnStatus", ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(0 as int) AS ReturnStatus", ref SQL);
            }

            // Match Status

            if (IncludeSelectField(EItemDetailField.MatchAccountNumber))
            {
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("I.MatchAccountNum AS MatchAccountNumber", ref SQL);
                else
                    m_SQL.AppendWithComma("'' AS MatchAccountNumber", ref SQL);
            }

            // Return Reference

            if (IncludeSelectField(EItemDetailField.ReturnRef))
            {
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("I.ReturnRef", ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(-1 as bigint) AS ReturnRef", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.ReturnReason))
            {
                // Non-return rows get a single space, and the ReturnReasonChar column below maps a
                // single space to NULL.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("I.ReturnReason", ref SQL);
                else
                    m_SQL.AppendWithComma("' ' AS ReturnReason", ref SQL);
            }


            if (IncludeSelectField(EItemDetailField.VendorIdentifier))
            {
                // Returns carry their own vendor identifier, while forwards and credits take the
                // one on their file.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("I.VendorIdentifier", ref SQL);
                else
                    m_SQL.AppendWithComma("F.VendorIdentifier", ref SQL);
            }


            // Files

            if (IncludeSelectField(EItemDetailField.FileExists))
            {
                // Each file flag is rendered through GetBitAs with its own third argument: true
                // for FileExists and false for the other four.
                m_SQL.AppendWithComma(m_SQL.GetBitAs("F.FileExists","FileExists",true), ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.FlagForDeletion))
            {
                m_SQL.AppendWithComma(m_SQL.GetBitAs("F.FlagForDeletion", "FlagForDeletion", false), ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.FileExported))
            {
                m_SQL.AppendWithComma(m_SQL.GetBitAs("F.FileExported", "FileExported", false), ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.IsIncoming))
            {
                m_SQL.AppendWithComma(m_SQL.GetBitAs("F.IsIncoming", "IsIncoming", false), ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.ImagesExported))
            {
                m_SQL.AppendWithComma(m_SQL.GetBitAs("F.ImagesExported", "ImagesExported", false), ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.HasImageInFile))
            {
                // Each item kind checks image views against its own id column. Image-duplicate
                // rows are fixed at 1, because the image subquery only ever matches items that
                // have image data hashes.
                if (sqlParms.IsForReturns)
                {
                    m_SQL.AppendWithComma(FormatHasImageInFile("ReturnItemID"),  ref SQL);
                }
                else if (sqlParms.IsForCredits)
                {
                    m_SQL.AppendWithComma(FormatHasImageInFile("CreditItemID"),  ref SQL);
                }
                else if (sqlParms.IsForImageDuplicates)
                {
                    m_SQL.AppendWithComma("CAST(1 AS bit) AS HasImageInFile",       ref SQL);
                }
                else
                {
                    m_SQL.AppendWithComma(FormatHasImageInFile("ItemID"), ref SQL);
                }
            }

            // Amounts

            if (IncludeSelectField(EItemDetailField.BundleAmount))
            {
                m_SQL.AppendWithComma("BC.TotalAmt AS BundleAmount", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.CashLetterAmount))
            {
                m_SQL.AppendWithComma("CC.TotalAmt AS CashLetterAmount", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.FileAmount))
            {
                m_SQL.AppendWithComma("FC.FileTotalAmt AS FileAmount", ref SQL);
            }

            //
            // Suspects
            //

            if (IncludeSelectField(EItemDetailField.DuplicateSuspectStatus) && X9Settings.MultiSuspectMode && sqlParms.IsForSuspects)
            {
                // Suspect status needs the selected field, multi-suspect mode and IsForSuspects
                // all at once. Credits then get a constant 0, and the other kinds use the shared
                // suspect expression.
                if (sqlParms.IsForCredits)
                {
                    m_SQL.AppendWithComma("0 AS DuplicateSuspectStatus", ref SQL);
                }
                else
                {
                    m_SQL.AppendWithComma(m_SQL.GetSuspectStatusField(ESuspectType.Duplicate), ref SQL);
                }
            }

            // Is the Duplicate

            if (IncludeSelectField(EItemDetailField.IsTheDuplicate))
            {
                // In duplicate queries a row is the duplicate when the outer item is the flagged
                // I2 item itself. For example, if item 7 is flagged and matches item 3, the row
                // for 7 gives 1 and the row for 3 gives 0. Outside duplicate queries forwards use
                // the shared IsItemDuplicate expression.
                if (sqlParms.IsForItemDuplicates || sqlParms.IsForImageDuplicates)
                {
                    m_SQL.AppendWithComma("CAST((CASE I.ItemID WHEN I2.ItemID THEN 1 ELSE 0 END) AS bit) AS IsTheDuplicate", ref SQL);
                }
                else if (sqlParms.IsForReturns || sqlParms.IsForCredits)
                {
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IsTheDuplicate", ref SQL);
                }
                else
                {
                    m_SQL.AppendWithComma(String.Format("CAST({0} AS bit) AS IsTheDuplicate", m_SQL.IsItemDuplicate), ref SQL);
                }
            }

            // Duplicate detection state

            if (IncludeSelectField(EItemDetailField.IngestedAsDuplicate))
            {
                // IngestedAsDuplicate and the MICR and image duplicate flags exist only on forward
                // items; returns and credits always report 0.
                if (sqlParms.IsForReturns || sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IngestedAsDuplicate", ref SQL);
                else
                    m_SQL.AppendWithComma(String.Format("CAST({0} AS bit) AS IngestedAsDuplicate", m_SQL.IsItemDuplicate), ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.IsMicrDuplicate))
            {
                if (sqlParms.IsForReturns || sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IsMicrDuplicate", ref SQL);
                else
                    m_SQL.AppendWithComma(String.Format("CAST({0} AS bit) AS IsMicrDuplicate", m_SQL.IsMicrDuplicate), ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.IsImageDuplicate))
            {
                if (sqlParms.IsForReturns || sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IsImageDuplicate", ref SQL);
                else
                    m_SQL.AppendWithComma(String.Format("CAST({0} AS bit) AS IsImageDuplicate", m_SQL.IsImageDuplicate), ref SQL);
            }

            // Oh yes they are! E13B (MICR) fields

            if (IncludeSelectField(EItemDetailField.OnUs))
            {
                // Credits have no MICR on-us or check number data, so they get empty strings in
                // these columns.
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("'' AS OnUs", ref SQL);
                else
                    m_SQL.AppendWithComma("I.OnUs", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.AuxOnUs))
            {
                // Returns take the highest AuxOnUs from their addendum B rows through the FindI33
                // join, which GetFromClause adds when AuxOnUs is selected.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("FindI33.AuxOnUs", ref SQL);
                else
                    m_SQL.AppendWithComma("I.AuxOnUs", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.AccountNum))
            {
                m_SQL.AppendWithComma("I.AccountNum AS AccountNumber", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.CheckNum))
            {
                if (sqlParms.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS CheckNumber", ref SQL);
                }
                else
                {
                    m_SQL.AppendWithComma("I.CheckNum AS CheckNumber", ref SQL);
                }
            }

            if (IncludeSelectField(EItemDetailField.RoutingNum))
            {
                m_SQL.AppendWithComma("I.RoutingNum", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.CheckDigit))
            {
                m_SQL.AppendWithComma("I.CheckDigit", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.EPC))
            {
                m_SQL.AppendWithComma("I.EPC", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.SequenceNum))
            {
                m_SQL.AppendWithComma("I.SequenceNum AS SequenceNum",               ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.ItemAmount))
            {
                m_SQL.AppendWithComma("I.ItemAmt AS ItemAmount",                    ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.ItemStatus))
            {
                // Credits report status 0; other kinds map a NULL status to 0 before the integer
                // cast.
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("0 AS ItemStatusAsInt", ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(COALESCE(I.ItemStatus, 0) AS int) AS ItemStatusAsInt", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.IngestedItemStatus))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("0 AS IngestedItemStatusAsInt", ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(COALESCE(I.IngestedItemStatus, 0) AS int) AS IngestedItemStatusAsInt", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.MatchType))
            {
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("CAST(COALESCE(I.MatchType, 0) AS int) AS MatchType", ref SQL);
                else
                    m_SQL.AppendWithComma("0 as MatchType", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.OverdrawnStatus))
            {
                // Overdrawn status comes from the largest value across a return's account rows. It
                // is -1 when no account row exists, and always -1 for forwards and credits.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("CAST(COALESCE(SumAccount.OverdrawnStatus, -1) AS int) AS OverdrawnStatus", ref SQL);
                else
                    m_SQL.AppendWithComma("-1 as OverdrawnStatus", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.ReturnError))
            {
                // Returns compute the error from the shared ItemStatusReturned expression, credits
                // give 0, and forwards cast their stored ReturnError.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma(String.Format("CAST({0} AS int) AS ReturnError", m_SQL.ItemStatusReturned), ref SQL);
                else if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("0 AS ReturnError", ref SQL);
                else
                    m_SQL.AppendWithComma("(CAST(I.ReturnError AS int)) AS ReturnError", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.ReturnReasonChar))
            {
                if (sqlParms.IsForReturns)
                {
                    // Only a single, non-space reason character is passed on; for example ' ' or a
                    // two-character value becomes NULL. Forwards apply the same rule to
                    // MarkedForReturnReason, and PopulateReturnReasonText turns NULL into "Not
                    // Set".
                    m_SQL.AppendWithComma("CASE WHEN LEN(I.ReturnReason)=1 AND I.ReturnReason <> ' ' THEN I.ReturnReason ELSE NULL END AS ReturnReasonChar", ref SQL);
                    m_SQL.AppendWithComma("I.ReturnCatalystReason AS ReturnReasonCatalystCode",  ref SQL);
                }
                else if (sqlParms.IsForCredits)
                {
                    m_SQL.AppendWithComma("NULL AS ReturnReasonChar",ref SQL);
                    m_SQL.AppendWithComma("NULL AS ReturnReasonCatalystCode", ref SQL);
                }
                else
                {
                    m_SQL.AppendWithComma("CASE WHEN LEN(I.MarkedForReturnReason)=1 AND I.MarkedForReturnReason <> ' ' THEN I.MarkedForReturnReason ELSE NULL END AS ReturnReasonChar", ref SQL);
                    m_SQL.AppendWithComma("I.MarkedForReturnCatalystReason AS ReturnReasonCatalystCode", ref SQL);
                }
            }

            if (IncludeSelectField(EItemDetailField.ReturnRoutingNum))
            {
                if (sqlParms.IsForReturns)
                {
                    // Both columns are emitted together in every branch. Only forwards have a
                    // stored ReturnDateTime; the other branches give null.
                    m_SQL.AppendWithComma("I.RoutingNum AS ReturnRoutingNum", ref SQL);
                    m_SQL.AppendWithComma("null as ReturnDateTime", ref SQL);
                }
                else if (sqlParms.IsForCredits)
                {
                    m_SQL.AppendWithComma("'' AS ReturnRoutingNum", ref SQL);
                    m_SQL.AppendWithComma("null as ReturnDateTime", ref SQL);
                }
                else
                {
                    m_SQL.AppendWithComma(String.Format("{0} AS ReturnRoutingNum", m_SQL.ReturnRoutingNum), ref SQL);
                    m_SQL.AppendWithComma("I.ReturnDateTime", ref SQL);
                }
            }

            if (IncludeSelectField(EItemDetailField.IsInvalidMarkedForReturn))
            {
                // Forwards ask the database function dbo._fnInvalidMarkedForReturn, passing
                // status, reason and the return routing expression; other kinds give 0.
                if (sqlParms.IsForReturns || sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IsInvalidMarkedForReturn", ref SQL);
                else
                    m_SQL.AppendWithComma(String.Format("dbo._fnInvalidMarkedForReturn(I.ItemStatus, I.MarkedForReturnReason, {0}) AS IsInvalidMarkedForReturn", m_SQL.ReturnRoutingNum), ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.IsManualReturnRoutingNum))
            {
                if (sqlParms.IsForReturns || sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("CAST(0 AS bit) AS IsManualReturnRoutingNum", ref SQL);
                else
                    m_SQL.AppendWithComma("CAST((CASE WHEN I.ManualReturnRoutingNum IS NOT NULL THEN 1 ELSE 0 END) AS bit) AS IsManualReturnRoutingNum", ref SQL);
            }

            //
            // Check for management information columns, we keep these on the right end of the
            // select statement to get the most dynamic columns up front. A performance
            // concern??? Something to consider in deep security with many select columns
            // - reorder based on most dynamic first <= ZERO MATCH
            //

            if (IncludeSelectField(EItemDetailField.BusinessDate))
            {
                m_SQL.AppendWithComma("B.BusinessDt AS BusinessDate", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.ECEInstitutionRoutingNum))
            {
                m_SQL.AppendWithComma("B.InstRoutingNum AS ECEInstitutionRoutingNum", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.LastUpdatedDateTime))
            {
                m_SQL.AppendWithComma("F.LastUpdatedDttm AS LastUpdatedDateTime", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.FileURL))
            {
                m_SQL.AppendWithComma("F.FileURL", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.FileName))
            {
                m_SQL.AppendWithComma("F.FileName", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.OriginRoutingNum))
            {
                m_SQL.AppendWithComma("F.OriginRoutingNum", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.PayorSequenceNum))
            {
                // Credits have no endorsement addenda, so the Payor, FRB and BOFD columns get
                // empty strings, a single-space reason, or GetDate() for the date columns.
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("'' AS PayorSequenceNum", ref SQL);
                else
                    m_SQL.AppendWithComma("Payor.EndorsingSeqNum AS PayorSequenceNum", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.PayorRoutingNum))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("'' AS PayorRoutingNum", ref SQL);
                else
                    m_SQL.AppendWithComma("Payor.EndorsingRoutingNum AS PayorRoutingNum", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.PayorBusinessDate))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("GetDate() AS PayorBusinessDate", ref SQL);
                else
                    m_SQL.AppendWithComma("Payor.EndorsingBankDt AS PayorBusinessDate", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.PayorReturnReason))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("' ' AS PayorReturnReason", ref SQL);
                else
                    m_SQL.AppendWithComma("Payor.ReturnReason AS PayorReturnReason", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.FRBSequenceNum))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("'' AS FRBSequenceNum", ref SQL);
                else
                    m_SQL.AppendWithComma("FRB.EndorsingSeqNum AS FRBSequenceNum", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.FRBRoutingNum))
            {

                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("'' AS FRBRoutingNum", ref SQL);
                else
                    m_SQL.AppendWithComma("FRB.EndorsingRoutingNum AS FRBRoutingNum", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.FRBBusinessDate))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("GetDate() AS FRBBusinessDate", ref SQL);
                else
                    m_SQL.AppendWithComma("FRB.EndorsingBankDt AS FRBBusinessDate", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.BOFDRoutingNum))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("'' AS BOFDRoutingNum", ref SQL);
                else
                    m_SQL.AppendWithComma("BOFDRoutingNum", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.BOFDBusinessDate))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("GetDate() AS BOFDBusinessDate", ref SQL);
                else if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("BOFDBusinessDate", ref SQL);
                else
                    m_SQL.AppendWithComma("BOFDBusinessDt AS BOFDBusinessDate", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.BOFDDepAccountNum))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("'' AS BOFDDepAccountNum", ref SQL);
                else if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("BOFDDepAccountNum", ref SQL);
                else
                    m_SQL.AppendWithComma("BOFDDepAccntNum AS BOFDDepAccountNum", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.BOFDSequenceNum))
            {
                if (sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("'' AS BOFDSequenceNum", ref SQL);
                else if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("BOFDSequenceNum", ref SQL);
                else
                    m_SQL.AppendWithComma("BOFDSeqNum AS BOFDSequenceNum", ref SQL);
            }

            // Only forwards have the payor addendum C row id; returns and credits give -1.
            if (IncludeSelectField(EItemDetailField.PayorAddendumCID))
            {
                if (sqlParms.IsForReturns || sqlParms.IsForCredits)
                    m_SQL.AppendWithComma("CAST(-1 as bigint) AS PayorAddendumCID", ref SQL);
                else
                    m_SQL.AppendWithComma("Payor.AddendCID AS PayorAddendumCID", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.CashLetterBusinessDate))
            {
                m_SQL.AppendWithComma("C.BusinessDt AS CashLetterBusinessDate", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.ReviewOrder))
            {
                m_SQL.AppendWithComma("ReviewOrder", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.ItemAdjustmentStatus))
            {
                m_SQL.AppendWithComma("CAST(GL.ItemAdjustmentStatus as int) AS ItemAdjustmentStatus",  ref SQL);
            }


            if (IncludeSelectField(EItemDetailField.MakerName))
            {
                m_SQL.AppendWithComma("MakerName",  ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.PayeeName))
            {
                if (sqlParms.IsForReturns)
                {
                    // A return with no payee on X falls back to the highest FullName among its
                    // account rows.
                    m_SQL.AppendWithComma("COALESCE(X.PayeeName, SumAccount.FullName) AS PayeeName", ref SQL);
                }
                else
                {
                    m_SQL.AppendWithComma("X.PayeeName", ref SQL);
                }
            }

            if (IncludeSelectField(EItemDetailField.IsSplitPaymentSuspect))
            {
                m_SQL.AppendWithComma("IsSplitPaymentSuspect", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.IsActive))
            {
                m_SQL.AppendWithComma(String.Format("{0} as IsActive",m_SQL.IsActiveField), ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.CheckDate))
            {
                m_SQL.AppendWithComma("CheckDate",ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.DepositDate))
            {
                m_SQL.AppendWithComma("DepositDate", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.HoldDateTime))
            {
                m_SQL.AppendWithComma("HoldDateTime", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.HoldReleaseDateTime))
            {
                m_SQL.AppendWithComma("HoldReleaseDateTime", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.IrdPrintDateTime))
            {
                m_SQL.AppendWithComma("IrdPrintDateTime", ref SQL);
            }


            if (IncludeSelectField(EItemDetailField.IsSplit))
            {
                // Split, account count and closed state come from the SumAccount join and exist
                // only for returns. Other kinds get 0 in each column.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma(String.Format("{0} as IsSplit", IsSplitField),ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(0 as bit) as IsSplit", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.NumAccounts))
            {
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("SumAccount.NumAccounts",ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(0 as int) as NumAccounts", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.IsClosed))
            {
                // IsClosed comes from the shared expression and applies only to returns; other
                // kinds get 0.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma(String.Format("{0} as IsClosed",m_SQL.IsClosed), ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(0 as bit) as IsClosed", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.CloseStatus))
            {
                // A NULL close status becomes 0, and ClosedDateTime is always emitted alongside
                // it.
                m_SQL.AppendWithComma("CAST(COALESCE(X.CloseStatus, 0) AS int) AS CloseStatus", ref SQL);
                m_SQL.AppendWithComma("X.ClosedDateTime", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.NumLetters))
            {
                // Letter and posting note counts come from per-return subqueries. They are NULL
                // for returns with no rows, and forwards and credits always report 0.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("SumLetter.NumLetters", ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(0 as int) as NumLetters", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.NumPostingNotes))
            {
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithComma("SumPostingNote.NumPostingNotes", ref SQL);
                else
                    m_SQL.AppendWithComma("CAST(0 as int) as NumPostingNotes", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.IsPaperCapture))
            {
                m_SQL.AppendWithComma("X.IsPaperCapture", ref SQL);
            }
            if (IncludeSelectField(EItemDetailField.PaperCaptureFileName))
            {
                m_SQL.AppendWithComma("X.PaperCaptureFileName", ref SQL);
            }
            if (IncludeSelectField(EItemDetailField.PaperCaptureSourceGL))
            {
                m_SQL.AppendWithComma("X.PaperCaptureSourceGL", ref SQL);
            }
            if (IncludeSelectField(EItemDetailField.PaperCaptureGenLetter))
            {
                m_SQL.AppendWithComma("X.PaperCaptureGenLetter", ref SQL);
            }

            if(IncludeSelectField(EItemDetailField.ECERoutingNum))
            {
                m_SQL.AppendWithComma("C.ECERoutingNum", ref SQL);
            }
            
            // This column is always emitted, whatever fields are selected, and always as the final
            // column. The item's own recorded time is used, falling back to the file's received
            // time.
            m_SQL.AppendWithNoComma("COALESCE(I.RecordedDateTime, F.RecdDttm) AS RecordedDateTime", ref SQL);


            return SQL.ToString();
        }


        /// <param name="criteria">
        /// List of ItemDetail criteria objects which specify the 
        /// number of joins required (i.e the LEFT JOIN tables)
        /// </param>
        /// <param name="options">
        /// Instance of ItemDetailSQLParms class which holds a set of
        /// properties that configure the returned select columns based on code requirements
        /// </param>
        protected override string GetFromClause(List<BaseCriteriaP<EItemDetailField>> criteria, object options)
        {
            // Builds the FROM text in this order: base tables, duplicate subquery, lookup joins
            // for the item kind, user and channel joins, control-total joins, then addenda and log
            // joins that the criteria ask for. Most joins depend on the same IncludeSelectField
            // tests GetSelectFields uses, so a column and the alias it reads appear together.
            bool bGetAddendaA = false;
            bool bGetAddendaC = false;
            bool bGetDBLog = false;

            ItemDetailSQLParms sqlParms = (ItemDetailSQLParms)options;
            // Counting duplicates only needs ids, so the forward lookup joins and the common user
            // and channel joins are left out. The X-based user joins and control-total joins below
            // still follow field selection.
            bool bCountingDuplicates = (sqlParms.IsForItemDuplicates || sqlParms.IsForImageDuplicates) && sqlParms.IsForCount;

            // Criteria are null when called from GetDupItemDetailFromClause, so duplicate queries
            // never get the addenda or log joins.
            if (criteria != null)
            {
                foreach (ItemDetailCriteria c in criteria)
                {
                    if (c.DbTable == EDbTable.AddendumA)
                        bGetAddendaA = true;
                    if (c.DbTable == EDbTable.AddendumC)
                        bGetAddendaC = true;
                    if (c.DbTable == EDbTable.DBLog)
                        bGetDBLog = true;
                }
            }


            // If we are collapsing duplicates then we execute a table-scan to find item duplicates;

            // if what we have here is different then what the logic in the query result collapse does,
            // count will fail to report the correct number of duplicates as some will be omitted
            // through duplicates that collapse because we only record count down to 0 based on
            // the original ItemID having duplicates. if we only have the second ItemID which is
            // duplicate, we don't collapse incorrectly!

            StringBuilder SQL = new StringBuilder();

            // Add Item/Return/Credit and subsequent INNER JOINS fot Cash Letters and File
            SQL.Append("FROM ");
            // The base table, I, is chosen by item kind, together with its inner joins to the cash
            // letter and file tables, and in multi-suspect mode the suspect tables (ISUS aliases)
            // whose status GetSelectFields reads whenever IsForSuspects is set.
            SQL.Append(this.m_SQL.GetItemTableAndInnerJoins(sqlParms.IsForReturns, sqlParms.IsForCredits, sqlParms.IsForImageDuplicates, sqlParms.IsForSuspects, true));

            //
            // =================================== ==========================================================
            //
            // DUPLICATE ITEM DETECTION
            //

            if (sqlParms.IsForItemDuplicates)
            {
                // The MICR subquery selects the flagged duplicates within the lookup's id or day
                // range and joins them back to the outer items that share their MICR key.
                this.m_SQL.AppendWithNoComma("INNER JOIN (SELECT TOP 999999 I.ItemId, IXRoutingNum, IXOnUs, IXAuxOnUs FROM", ref SQL);

                this.m_SQL.AppendItemTableAndInnerJoins(false, sqlParms.IsForCredits, false, false, 9, sqlParms.IsForItemDuplicates, ref SQL);

                this.m_SQL.AppendWithNoComma("         WHERE", ref SQL);
                if (sqlParms.IsByDay)
                    this.m_SQL.AppendWithNoComma("             IsMicrDuplicate=1 AND  {0} >= '{1}' AND {0} <= '{2}' ORDER BY I.ItemID DESC)", ref SQL);
                else
                    this.m_SQL.AppendWithNoComma("             IsMicrDuplicate=1 AND {0} = {1} ORDER BY I.ItemID DESC)", ref SQL);
                
                // Outer items match a flagged item on routing number and on-us. A NULL aux on-us
                // is treated as 0 on both sides, so two items that both lack aux on-us still pair
                // up.
                this.m_SQL.AppendWithNoComma("\t\tAS I2 ON I2.IXRoutingNum = I.IXRoutingNum AND I2.IXOnUs = I.IXOnUs AND ", ref SQL);
                this.m_SQL.AppendWithNoComma("           COALESCE(I2.IXAuxOnUs, 0) = COALESCE(I.IXAuxOnUs, 0) ", ref SQL);
            }
            else if (sqlParms.IsForImageDuplicates)
            {
                int nImageSampleMax;
                // The image subquery's row cap depends on the page size. With MaxTop 1000 and
                // ProcTop 100, 100 is below 1000/4 = 250, so the cap is 400. With ProcTop 300, or
                // when counting, the cap is the full 1000.
                if (this.QueryOptions.ProcTop >= (this.QueryOptions.MaxTop / 4) || sqlParms.IsForCount)
                    nImageSampleMax = this.QueryOptions.MaxTop;
                else
                    nImageSampleMax = this.QueryOptions.ProcTop * 4;

                // Only front image views (ViewSideIndicator '0') flagged as image duplicates are
                // taken. They are matched to the outer I52 image rows by both hash columns.
                this.m_SQL.AppendWithNoComma(String.Format("INNER JOIN (SELECT TOP ({0}) I.ItemID, ImageDataHash, IXImageDataHash FROM", nImageSampleMax), ref SQL);

                this.m_SQL.AppendItemTableAndInnerJoins(false, sqlParms.IsForCredits, true, false, 9, sqlParms.IsForItemDuplicates , ref SQL);

                this.m_SQL.AppendWithNoComma("         WHERE", ref SQL);
                if (sqlParms.IsByDay)
                    this.m_SQL.AppendWithNoComma("             IsImageDuplicate=1 AND I50.ViewSideIndicator='0' AND {0} >= '{1}' AND {0} <= '{2}')", ref SQL);
                else
                    this.m_SQL.AppendWithNoComma("             IsImageDuplicate=1 AND I50.ViewSideIndicator='0' AND {0} = {1})", ref SQL);

                // The join needs I52 in the outer FROM; GetItemTableAndInnerJoins was given
                // IsForImageDuplicates above for that purpose.
                this.m_SQL.AppendWithNoComma("\t\tAS I2 ON I2.IXImageDataHash = I52.IXImageDataHash AND I2.ImageDataHash = I52.ImageDataHash", ref SQL);
            }

            // Add supplementary LEFT OUTER JOIN information by checking the returns and suspect columns
            // RETURNS

            if (sqlParms.IsForReturns)
            {
                // Return lookups are joined through grouped subqueries that pick one addendum row
                // per return, so a return with several addenda still yields one row.
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ReservedUserID, EItemDetailField.ReservedUserName, EItemDetailField.IsReserved }))
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _InUse AS INUSE ON INUSE.ReturnItemID = I.ReturnItemID", ref SQL);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.PayorSequenceNum, EItemDetailField.PayorRoutingNum, EItemDetailField.PayorReturnReason }))
                {
                    // The payor columns come from the return's highest-numbered addendum D row.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(RetAddendDID) AS RetAddendDID, ReturnItemID FROM _X937_35_ReturnAddendumD GROUP BY ReturnItemId) AS FindPayor ON FindPayor.ReturnItemID = I.ReturnItemID", ref SQL);
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_35_ReturnAddendumD AS Payor ON Payor.RetAddendDID = FindPayor.RetAddendDID", ref SQL);
                }

                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.FRBSequenceNum, EItemDetailField.FRBRoutingNum, EItemDetailField.FRBBusinessDate }))
                {
                    // FRB uses the addendum D id one below the highest. With ids 10, 11 and 12 it
                    // picks 11. With a single id 10, 9 is below the minimum, so the id is NULL and
                    // no FRB row joins.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ((CASE WHEN (MAX(RetAddendDID)-1) >= MIN(RetAddendDID) THEN MAX(RetAddendDID)-1 ELSE NULL END) ) AS RetAddendDID, ReturnItemID FROM _X937_35_ReturnAddendumD GROUP BY ReturnItemId) AS FindFRB ON FindFRB.ReturnItemID = I.ReturnItemID", ref SQL);
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_35_ReturnAddendumD AS FRB ON FRB.RetAddendDID = FindFRB.RetAddendDID", ref SQL);
                }

                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.BOFDSequenceNum, EItemDetailField.BOFDRoutingNum, EItemDetailField.BOFDBusinessDate, EItemDetailField.BOFDDepAccountNum, EItemDetailField.BOFDDepositAccount }))
                {
                    // The BOFD subquery renames nothing but casts BOFDBusinessDate to DateTime.
                    // GetSelectFields reads its columns by their plain names in the returns
                    // branch.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(RetAddendAID) AS RetAddendAID, ReturnItemID AS ReturnItemID FROM _X937_32_ReturnAddendumA GROUP BY ReturnItemId) AS FindI32 ON FindI32.ReturnItemID = I.ReturnItemID", ref SQL);
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT RetAddendAID, BOFDSequenceNum, BOFDRoutingNum, CAST(BOFDBusinessDate AS DateTime) AS BOFDBusinessDate, BOFDDepAccountNum  FROM _X937_32_ReturnAddendumA) AS BOFD ON BOFD.RetAddendAID = FindI32.RetAddendAID", ref SQL);
                }

                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.AuxOnUs }))
                {
                    // Only the largest AuxOnUs among the return's addendum B rows is kept.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(AuxOnUs) AS AuxOnUs, ReturnItemID AS ReturnItemID FROM _X937_33_ReturnAddendumB GROUP BY ReturnItemId) AS FindI33 ON FindI33.ReturnItemID = I.ReturnItemID", ref SQL);
                }

                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ItemAdjustmentStatus }))
                {
                    // Return adjustments exclude batch rows and keep the lowest AdjStatus per
                    // return.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ReturnItemID, MIN(AdjStatus) as ItemAdjustmentStatus FROM _ItemAdjustment WHERE IsBatch=0 GROUP BY ReturnItemID) AS GL ON GL.ReturnItemID = I.ReturnItemID", ref SQL);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.IsSplit, EItemDetailField.NumAccounts, EItemDetailField.IsClosed, EItemDetailField.PayeeName, EItemDetailField.OverdrawnStatus }))
                {
                    // One grouped subquery gives several per-return account values. IsClosed is 1
                    // only when every account row's SplitCloseStatus is positive: statuses 1 and 2
                    // give 1, and 0 and 2 give 0.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ReturnItemID, COUNT(ItemAccountID) As NumAccounts, MIN(SplitCloseStatus) AS MinSplitCloseStatus, MAX(OverdrawnStatus) AS OverdrawnStatus, MAX(FullName) AS FullName, CAST(CASE WHEN MIN(SplitCloseStatus) > 0 THEN 1 ELSE 0 END AS bit) AS IsClosed FROM _ItemAccount GROUP BY ReturnItemID) AS SumAccount ON SumAccount.ReturnItemID = I.ReturnItemID", ref SQL);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.NumLetters }))
                {
                    // Letters are counted per return through their account rows. A return with
                    // none gets NULL from the left join.
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ReturnItemID, COUNT(AccountLetterID) As NumLetters FROM _AccountLetter  L INNER JOIN _ItemAccount A ON A.ItemAccountID = L.ItemAccountID GROUP BY ReturnItemID) AS SumLetter on SumLetter.ReturnItemID = I.ReturnItemID", ref SQL);
                }
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.NumPostingNotes }))
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ReturnItemID, COUNT(AccountNoteID) As NumPostingNotes FROM _AccountNote N INNER JOIN _ItemAccount A ON A.ItemAccountID = N.ItemAccountID GROUP BY ReturnItemID) AS SumPostingNote on SumPostingNote.ReturnItemID = I.ReturnItemID", ref SQL);
                }
            }
            else if (!sqlParms.IsForCredits)
            {
                //
                // =================================== ==========================================================
                // FORWARDS

                if (!bCountingDuplicates)
                {
                    // RESERVED has to be LEFT OUTER JOIN because a forward item MIGHT be reserved!
                    if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ReservedUserID, EItemDetailField.ReservedUserName, EItemDetailField.IsReserved }))
                    {
                        // Forwards join _InUse on ItemID, and returns and credits on their own
                        // ids, so INUSE always refers to this row's kind.
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN _InUse AS INUSE ON INUSE.ItemID = I.ItemID", ref SQL);
                    }
                    if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.PayorSequenceNum, EItemDetailField.PayorRoutingNum, EItemDetailField.PayorReturnReason }))
                    {
                        // Forward payor data is the highest AddendumC row marked internal, and FRB
                        // data below is the highest marked not internal. Both are joined only
                        // outside duplicate counting.
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(AddendCID) AS AddendCID, ItemID FROM _X937_28_AddendumC WHERE IsInternal=1 GROUP BY ItemId) AS FindPayor ON FindPayor.ItemID = I.ItemID", ref SQL);
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_28_AddendumC AS Payor ON Payor.AddendCID = FindPayor.AddendCID", ref SQL);
                    }

                    if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.FRBSequenceNum, EItemDetailField.FRBRoutingNum, EItemDetailField.ReturnRoutingNum }))
                    {
                        // These joins are also added when ReturnRoutingNum is selected, alongside
                        // the BOFD joins, because the forward ReturnRoutingNum column uses the
                        // shared ReturnRoutingNum expression.
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(AddendCID) AS AddendCID, ItemID FROM _X937_28_AddendumC WHERE IsInternal=0 GROUP BY ItemId) AS FindFRB ON FindFRB.ItemID = I.ItemID", ref SQL);
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_28_AddendumC AS FRB ON FRB.AddendCID = FindFRB.AddendCID", ref SQL);
                    }

                    if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.BOFDSequenceNum, EItemDetailField.BOFDRoutingNum, EItemDetailField.BOFDBusinessDate, EItemDetailField.BOFDDepAccountNum, EItemDetailField.ReturnRoutingNum }))
                    {
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT MAX(AddendAID) AS AddendAID, ItemID AS ItemID FROM _X937_26_AddendumA GROUP BY ItemId) AS FindI26 ON FindI26.ItemID = I.ItemID", ref SQL);
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_26_AddendumA AS BOFD ON BOFD.AddendAID = FindI26.AddendAID", ref SQL);
                    }

                    if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ItemAdjustmentStatus }))
                    {
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT ItemID, MIN(AdjStatus) as ItemAdjustmentStatus FROM _ItemAdjustment Group by ItemID) AS GL ON GL.ItemID = I.ItemID", ref SQL);
                    }
                }
            }
            else
            {
                //
                // =================================== ==========================================================
                // CREDITS

                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ReservedUserID, EItemDetailField.ReservedUserName, EItemDetailField.IsReserved }))
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _InUse AS INUSE ON INUSE.CreditItemID = I.CreditItemID", ref SQL);
                }

                // Credits always get the adjustment join, whether or not ItemAdjustmentStatus is
                // selected.
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN (SELECT CreditItemID, MIN(AdjStatus) as ItemAdjustmentStatus FROM _ItemAdjustment Group by CreditItemID) AS GL ON GL.CreditItemID = I.CreditItemID", ref SQL);

                // Note: at present there is no need to go get credit headers as we store received amounts in the
                // credit table as opposed to a credit header table

            }

            // The U join follows either user fields or reserved fields, and IU needs both U's
            // condition and the reserved fields. Both are skipped while counting duplicates, which
            // never selects these columns.
            if (!bCountingDuplicates)
            {
                // FINAL COMMON TO ALL ---
                // For performance, get the user information in the final query and they to the items!

                if (IncludeSelectFields(new List<EItemDetailField>() 
                { 
                    EItemDetailField.UserID, 
                    EItemDetailField.UserName, 
                    EItemDetailField.ReservedUserID,
                    EItemDetailField.ReservedUserName, 
                    EItemDetailField.IsReserved

                }))
                {
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS U ON U.UserID = I.UserID", ref SQL);
                    // IU reads INUSE.UserID: only with the INUSE join above, which a reserved field brings
                    if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ReservedUserID, EItemDetailField.ReservedUserName, EItemDetailField.IsReserved }))
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS IU ON IU.UserID = INUSE.UserID", ref SQL);
                }
            }

            // These user joins read columns on the X alias and are added whenever their fields are
            // selected, including during duplicate counts.
            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.IrdPrintUserID, EItemDetailField.IrdPrintUserName }))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS IrdPrintU ON IrdPrintU.UserID = X.IrdPrintUserID", ref SQL);
            }

            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.CloseUserID, EItemDetailField.CloseUserName }))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS CloseU ON CloseU.UserID = X.CloseUserID", ref SQL);
            }

            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ProcessUserID, EItemDetailField.ProcessUserName }))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS ProcessU ON  ProcessU.UserID = X.ProcessUserID", ref SQL);
            }


            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.AccessedByUserID, EItemDetailField.AccessedByUserName }))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS AccessedByU ON AccessedByU.UserID = X.AccessedByUserID", ref SQL);
            }

            if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.PaperCaptureUserID, EItemDetailField.PaperCaptureUserName }))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _User AS PaperCaptureU ON PaperCaptureU.UserID = X.PaperCaptureUserID", ref SQL);
            }

            // Channels

            if (!bCountingDuplicates)
            {
                // We're still running this query for counts, inner queries would be wasted executions
                if (IncludeSelectFields(new List<EItemDetailField>() { EItemDetailField.ChannelID, EItemDetailField.ItemChannelID }))
                {
                    // In the ReturnDeposits routing mode the channel comes from the item's own
                    // ItemChannelID; otherwise it comes from the file's ChannelID. GetSelectFields
                    // reads CH.ShortName in both cases.
                    if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                    {
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN _Channel AS CH ON CH.ChannelID = I.ItemChannelID", ref SQL);
                    }
                    else
                    {
                        m_SQL.AppendWithNoComma("LEFT OUTER JOIN _Channel AS CH ON CH.ChannelID = F.ChannelID", ref SQL);
                    }
                }
            }

            // The file, cash letter and bundle control totals are each left joined only when their
            // amount column is selected. The joins are keyed on the F, C and B aliases from the
            // base joins.
            if (IncludeSelectField(EItemDetailField.FileAmount))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_99_FileControl AS FC ON F.FileID = FC.FileID", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.CashLetterAmount))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_90_CashLetterControl AS CC ON C.CLID = CC.CLID", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.BundleAmount))
            {
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_70_BundleControl AS BC ON B.BundleID = BC.BundleID", ref SQL);
            }

            if (IncludeSelectField(EItemDetailField.IsActive))
            {
                // The active cash letter subquery is aliased ActiveCL, and the IsActive expression
                // reads from it.
                m_SQL.AppendWithNoComma("LEFT OUTER JOIN " + m_SQL.ActiveCashLettersSubSelect + " ON ActiveCL.CLID = C.CLID", ref SQL);
            }

            //
            // ---------------FETCHED SECONDARY INFORMATION on ITEM/RETURN/CREDIT -------------------
            //

            // Addendums

            if (bGetAddendaA)
            {
                // Criteria that target addendum A join it as AA: return addendum A for returns,
                // and forward addendum A on ItemID for forward and credit queries.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_32_ReturnAddendumA AS AA ON I.ReturnItemID = AA.ReturnItemID", ref SQL);
                else
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_26_AddendumA AS AA ON I.ItemID = AA.ItemID", ref SQL);
            }

            if (bGetAddendaC)
            {
                // Criteria on addendum C join it as AC. Returns use the return addendum D table
                // under that alias.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_35_ReturnAddendumD AS AC ON I.ReturnItemID = AC.ReturnItemID", ref SQL);
                else
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _X937_28_AddendumC AS AC ON I.ItemID = AC.ItemID", ref SQL);
            }

            // DBLog

            if (bGetDBLog)
            {
                // Log criteria join _DBLog as L on whichever id the row kind carries. An item with
                // several log rows then appears once per log row.
                if (sqlParms.IsForReturns)
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _DBLog AS L ON L.ReturnItemID = I.ReturnItemID", ref SQL);
                else if (sqlParms.IsForCredits)
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _DBLog AS L ON L.CreditItemID = I.CreditItemID", ref SQL);
                else
                    m_SQL.AppendWithNoComma("LEFT OUTER JOIN _DBLog AS L ON L.ItemID = I.ItemID", ref SQL);
            }

            // Finished

            return SQL.ToString();
        }


        /// <summary>
        /// Maps the lookup kind to the column compared in the duplicate subquery's WHERE. It then
        /// fills the FROM text's placeholders: field and nID, or field and the day's midnight and
        /// end-of-day values. For EByID.CLID with nID 9 the test reads "C.CLID = 9".
        /// </summary>
        string GetDupItemDetailFromClause(EByID eBy, long? nID, DateTime? day, ItemDetailSQLParms parms)
        {
            string field;
            switch (eBy)
            {
                case EByID.ItemID: field = "I.ItemID"; break;
                case EByID.ReturnItemID: field = "I.ReturnItemID"; break;
                case EByID.BundleID: field = "B.BundleID"; break;
                case EByID.CLID: field = "C.CLID"; break;
                case EByID.DayDate: field = "I.RecordedDateTime"; break;
                case EByID.FileID:
                // Any kind not listed, including FileID, compares against F.FileID.
                default: field = "F.FileID"; break;
            }            

            // We need the FROM table set
            StringBuilder SQL = new StringBuilder(GetFromClause(null, parms));

            // We need the cross select logic
            if (parms.IsByDay && day.HasValue)
                return String.Format(SQL.ToString(), field, day.Value.AtMidnight(), day.Value.AtEndOfDay());
            else
                return String.Format(SQL.ToString(), field, nID);
        }


        #endregion


        protected override bool IsGrouped
        {
            get { return false; }
        }

        protected override bool IsDistinct
        {
            get { return false; }
        }

        /// <summary>
        /// Only an empty list is rejected. GetItemDetailSQL passes listFwd, which holds only the
        /// criteria that are not sort-only.
        /// </summary>
        protected override void Validate(List<BaseCriteriaP<EItemDetailField>> criteria)
        {
            if (criteria.Count == 0)
                throw new Exception("No item criteria has been specified.");
        }

    }


}
