/*
 * Reads and writes check item rows in SQL Server: forward, return and credit items, plus their
 * _ItemEx extension rows, account rows, notes, adjustments and return addenda. UpdateItem builds
 * one UPDATE from only the fields set on an ItemUpdateInfo, picks the table and key column by item
 * type, and can require or forbid a matching _InUse row. Most other methods wrap one stored
 * procedure, scalar function or fixed SQL statement and map its output parameters or reader rows
 * into result objects. UpdateItem, UpdateItemEx and UpdateItemProc open and close the shared
 * o.Connection themselves; every other method opens its own SqlConnection from o.ConnectionString.
 * Failures go to DbCommon.HandleException, and if that returns, the method returns the value it
 * started with (false, 0, null, an empty list or an empty identifier). User IDs are resolved
 * through DbUser.GetUserID before they are written or passed on.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;


using CDBItem = MelsaRia.X9SQL.DbItem;
using CDBItemAccount = MelsaRia.X9SQL.DbItemAccount;
using CDBAccountNote = MelsaRia.X9SQL.DbAccountNote;
using CAdjustment = MelsaRia.X9SQL.DbItemAdjustment;
using CDBItemAdjustment = MelsaRia.X9SQL.DbItemAdjustment;


namespace MelsaRia.X9SQL
{
    /// <summary>
    /// All methods are static and the class has no fields, so each call depends only on the
    /// SqlOptions it receives and on the global X9Settings values it reads.
    /// </summary>
    internal static class DbItem
    {
        #region static private

        /// <summary>
        /// Maps an item type to the table that holds its rows. Only ForwardItem, ReturnItem and
        /// CreditItem are handled; any other value throws, and inside UpdateItem that exception
        /// surfaces through its generic catch. For example ReturnItem gives "_X937_31_ReturnItem".
        /// GetIDColumn must cover the same three types so the table and key column always pair up.
        /// </summary>
        static private string GetItemTable(EItemType ItemType)
        {
            // The empty start value is never returned, because the default branch throws instead
            // of breaking.
            string tableName = "";
            switch (ItemType)
            {
                case EItemType.ForwardItem: tableName = "_X937_25_Item"; break;
                case EItemType.ReturnItem: tableName = "_X937_31_ReturnItem"; break;
                case EItemType.CreditItem: tableName = "_X937_61_CreditItem"; break;
                default: throw new Exception("Item Type not supported for " + ItemType.ToString());
            }
            return tableName;
        }

        /// <summary>
        /// Gives the key column for the table GetItemTable returns for the same type, for example
        /// CreditItem gives "CreditItemID". UpdateItem also uses this name to join or probe _InUse,
        /// so _InUse must carry a column with exactly the same name for each type.
        /// </summary>
        static private string GetIDColumn(EItemType ItemType)
        {
            string idCol = "";
            switch (ItemType)
            {
                case EItemType.ForwardItem: idCol = "ItemID"; break;
                case EItemType.ReturnItem: idCol = "ReturnItemID"; break;
                case EItemType.CreditItem: idCol = "CreditItemID"; break;
                default: throw new Exception("Item Type not supported for " + ItemType.ToString());
            }
            return idCol;
        }

        /// <summary>
        /// A null or empty routing number counts as nothing to check and passes. Any other value
        /// must be 8 or 9 characters long and must pass the IsInteger extension check, otherwise a
        /// plain Exception is thrown. For example "12345678" and "123456789" pass, while "1234567"
        /// fails on length.
        /// </summary>
        public static void ValidateRoutingNumber(string rt)
        {
            if (String.IsNullOrEmpty(rt)) return;
            if (rt.Length != 9 && rt.Length != 8)
            {
                throw new Exception("Routing number must be 9 digits");
            }
            if (!rt.IsInteger())
            {
                throw new Exception("Routing number must be numeric");
            }
        }

        #endregion
        #region Internal

        /// <summary>
        /// Updates one item row with only the fields set on p, then checks that exactly one row
        /// changed. Order of work: return-addendum AuxOnUs, early return if nothing is populated,
        /// ID, category and user checks, routing-number validation, MICR split, then the dynamic
        /// SET list, the reservation clause and the execute. An X9Exception comes out for no row,
        /// too many rows or any X9Exception raised inside; other failures are mapped to
        /// ItemNotFound or passed to HandleException with the last recorded stage.
        /// </summary>
        internal static void UpdateItem(SqlOptions o, ItemUpdateInfo p)
        {
            // Holds a label for the current stage; the generic catch adds it to the error, so each
            // block sets it before it adds parameters.
            String strLastAction = "start";
            try
            {
                strLastAction = "Update item 33";
                //if XML, AuxOnUs will be set
                if (p.ItemIdentifier.ItemType == EItemType.ReturnItem && p.AuxOnUs != null )
                {
                    // It runs on its own connection before the populated check, so a return item's
                    // addendum AuxOnUs is written even when the early return below then skips the
                    // main update.
                    UpdateItem33(o, p);
                }
                
                // Nothing to write, so no SQL runs; the return still goes through the finally
                // block, which calls o.Connection.Close() on a connection this call never opened.
                if (!p.IsPopulated()) return;
               
                // Both -1 and null count as an unset ID, and either one stops the update before
                // any connection is opened.
                if (p.ItemIdentifier.ID == -1 || p.ItemIdentifier.ID == null)
                {
                    throw new Exception("Item id is not set for " + p.ItemIdentifier.ItemType.ToString());
                }
                // Moving an item into the redeposit or return category is refused here; only the
                // category value is compared, so any other ID may be set freely.
                if (p.ItemCategoryID == X9Settings.RoutingRules.RedepositOrReturnItemCategoryID)
                {
                    throw new Exception("Attempting to update the category to Redeposit.  The calling code should use the redeposit subqueue instead.");
                }

                try
                {
                    // The resolved ID replaces p.UserID, so the caller sees it after the call. If
                    // GetUserID gives null, .Value throws, and the wrapper text becomes the error
                    // that reaches HandleException with the stage still reading "Update item 33".
                    p.UserID = DbUser.GetUserID(o, p.UserID, null).Value;
                }
                catch (Exception e)
                {
                    throw new Exception("Cannot update iid. Invalid user id."+e);
                }

                strLastAction = "validate routing number";
                // Checked before any SQL is built, on the untrimmed value; the same field is
                // written trimmed further down.
                ValidateRoutingNumber(p.ManualReturnRoutingNum);

                strLastAction = "onus and auxonus";
                // When both MICR fields are present, the account and check numbers are derived
                // from them and overwrite any AccountNum and CheckNum the caller set. If either
                // field is missing both are cleared, so a lone OnUs or AuxOnUs is never written.
                if (p.OnUs != null && p.AuxOnUs != null)
                {
                    string a, c;
                    MelsaRia.X9SQL.ICL.X9Micr.GetAccountAndCheckNum(p.OnUs, p.AuxOnUs, out a, out c);
                    p.AccountNum = a;
                    p.CheckNum = c;
                }
                else
                {
                    p.OnUs = null;
                    p.AuxOnUs = null;
                }

                strLastAction = "open connection";
                // Opens the shared connection; the finally block closes it whether the update
                // succeeds, throws or returns early.
                o.Connection.Open();
                using (SqlCommand cmdSql = SqlCommandEx.GetSqlCommand(o.Connection))
                {
                    // Collects the SET clauses through DbCommon.AppendUpdateSet. Every parameter
                    // added to cmdSql below is paired with its clause, so a clause added without
                    // its parameter, or the reverse, breaks the statement.
                    StringBuilder sbCommand = new StringBuilder();

                    strLastAction = "OnUs and IXOnUs";
                    if (!String.IsNullOrEmpty(p.OnUs))
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@OnUs", p.OnUs, 20, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "OnUs = @OnUs");
                        // Only forward items get the IX numeric copy of OnUs. Non-digits are
                        // stripped and at most 18 digits kept, which always fits in a long:
                        // "123/4567 8" becomes "12345678" and then 12345678. An OnUs with no
                        // digits at all makes Convert.ToInt64 throw.
                        if (p.ItemIdentifier.ItemType == EItemType.ForwardItem)
                        {
                            long ixOnUs = Convert.ToInt64(p.OnUs.RemoveNonNumerics().Left(18));
                            cmdSql.Parameters.Add(SqlParameterEx.CreateAsBigInt("@IXOnUs", ixOnUs, ParameterDirection.Input));
                            DbCommon.AppendUpdateSet(ref sbCommand, "IXOnUs = @IXOnUs");
                        }
                    }

                    strLastAction = "AuxOnUs and IXAuxOnUs";
                    // AuxOnUs and IXAuxOnUs are written to the item table only for forward items;
                    // for a return item the value went to the addendum row through UpdateItem33 at
                    // the top.
                    if (!String.IsNullOrEmpty(p.AuxOnUs) && p.ItemIdentifier.ItemType == EItemType.ForwardItem)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AuxOnUs", p.AuxOnUs, 20, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "AuxOnUs = @AuxOnUs");
                        long ixAuxOnUs = Convert.ToInt64(p.AuxOnUs.RemoveNonNumerics().Left(18));
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsBigInt("@IXAuxOnUs", ixAuxOnUs, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "IXAuxOnUs = @IXAuxOnUs");
                    }

                    strLastAction = "EPC";
                    if (!String.IsNullOrEmpty(p.EPC))
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@EPC", p.EPC, 1, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "EPC = @EPC");
                    }

                    strLastAction = "Item status";
                    // Both null and the cast -1 mean the status is unset; any other value is
                    // written.
                    if (p.ItemStatus != null && p.ItemStatus != (EItemStatus)(-1))
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@ItemStatus", (int)p.ItemStatus, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "ItemStatus = @ItemStatus");

                        // A forward item set to Returned also gets ReturnDateTime from the client
                        // clock (DateTime.Now), while LastUpdated further down uses the server's
                        // GETDATE().
                        if (p.ItemIdentifier.ItemType == EItemType.ForwardItem && p.ItemStatus == EItemStatus.Returned)
                        {
                            cmdSql.Parameters.Add(SqlParameterEx.CreateAsDateTime("@ReturnDateTime", DateTime.Now));
                            DbCommon.AppendUpdateSet(ref sbCommand, "ReturnDateTime = @ReturnDateTime");
                        }
                    }

                    strLastAction = "Item category";
                    if (p.ItemCategoryID != null)
                    {
                        // Category IDs are bound as tinyint, so they must fit the SQL tinyint
                        // range of 0 to 255.
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@ItemCategoryID", (int)p.ItemCategoryID, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "ItemCategoryID = @ItemCategoryID");
                    }

                    strLastAction = "original Item category";
                    if (p.OriginalItemCategoryID != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@OriginalItemCategoryID", (int)p.OriginalItemCategoryID, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "OriginalItemCategoryID = @OriginalItemCategoryID");
                    }

                    strLastAction = "previous Item category";
                    if (p.PreviousItemCategoryID != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@PreviousItemCategoryID", (int)p.PreviousItemCategoryID, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "PreviousItemCategoryID = @PreviousItemCategoryID");
                    }

                    strLastAction = "routing rule";
                    if (p.RoutingRule != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@RoutingRule", (int)p.RoutingRule, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "RoutingRule = @RoutingRule");
                    }

                    strLastAction = "routing num";
                    if (!String.IsNullOrEmpty(p.RoutingNum))
                    {
                        // A 9-character routing number with no check digit supplied gives its last
                        // character as the check digit, for example "123456789" gives CheckDigit
                        // "9". This block must run before the CheckDigit block, which writes the
                        // derived value.
                        if (p.RoutingNum.Length == 9 && p.CheckDigit == null)
                        {
                            p.CheckDigit = p.RoutingNum[8].ToString();
                        }

                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@RoutingNum", p.RoutingNum, 8, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "RoutingNum = @RoutingNum");
                        // Unlike the IX values for OnUs, this keeps every digit, with no 18-digit
                        // cap; a routing number without digits makes Convert.ToInt64 throw.
                        long ixRoutingNum = Convert.ToInt64(p.RoutingNum.RemoveNonNumerics());
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsBigInt("@IXRoutingNum", ixRoutingNum, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "IXRoutingNum = @IXRoutingNum");
                    }

                    strLastAction = "Check Digit";
                    // Writes a caller-supplied check digit or the one derived just above; a null
                    // check digit leaves the column as it is.
                    if (p.CheckDigit != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@CheckDigit", p.CheckDigit, 1, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "CheckDigit = @CheckDigit");
                    }                   

                    strLastAction = "account num";
                    if (!String.IsNullOrEmpty(p.AccountNum))
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountNum", p.AccountNum, 20, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "AccountNum = @AccountNum");
                        // IXAccountNum is taken from p as it stands and is written only together
                        // with a non-empty AccountNum, so the two columns change together.
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsBigInt("@IXAccountNum", p.IXAccountNum, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "IXAccountNum = @IXAccountNum");
                    }

                    strLastAction = "check num";
                    if (!String.IsNullOrEmpty(p.CheckNum))
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@CheckNum", p.CheckNum, 15, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "CheckNum = @CheckNum");
                        // As with the account number, IXCheckNum comes from p and is written only
                        // when CheckNum is non-empty.
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsBigInt("@IXCheckNum", p.IXCheckNum, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "IXCheckNum = @IXCheckNum");
                    }

                    strLastAction = "Return status";
					// ReturnStatus is written only when the identifier carries a ReturnItemID,
					// whatever ItemType says.
					if (p.ItemIdentifier.ReturnItemID != null)
                    {
                        if (p.ReturnStatus != null)
                        {
                            cmdSql.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@ReturnStatus", (int)p.ReturnStatus));
                            DbCommon.AppendUpdateSet(ref sbCommand, "ReturnStatus = @ReturnStatus");
                        }
                    }

                    strLastAction = "MatchType";
                    if (p.MatchType != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@MatchType", (int)p.MatchType, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "MatchType = @MatchType");
                    }
                        
                    // The stage label is not updated for the amount, so a failure here is reported
                    // as "MatchType". The property maps to the column ItemAmt.
                    if (p.ItemAmount != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsMoney("@ItemAmount", p.ItemAmount, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "ItemAmt = @ItemAmount");
                    }

                    strLastAction = "IsMicrDuplicate";
                    if (p.IsMicrDuplicate != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsBit("@IsMicrDuplicate", p.IsMicrDuplicate, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "IsMicrDuplicate = @IsMicrDuplicate");
                    }

                    strLastAction = "IsImageDuplicate";
                    if (p.IsImageDuplicate != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsBit("@IsImageDuplicate", p.IsImageDuplicate, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "IsImageDuplicate = @IsImageDuplicate");
                    }

                    strLastAction = "IsReturnDuplicate";
                    if (p.IsReturnDuplicate != null)
                    {
                        // Under this system setting the return-duplicate flag is also copied into
                        // the IsDuplicate column; IsReturnDuplicate is written either way.
                        if (X9Settings.ReturnDeposits_Routing_InReturns_OutForwards)
                        {
                            cmdSql.Parameters.Add(SqlParameterEx.CreateAsBit("@IsDuplicate", p.IsReturnDuplicate, ParameterDirection.Input));
                            DbCommon.AppendUpdateSet(ref sbCommand, "IsDuplicate = @IsDuplicate");
                        }
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsBit("@IsReturnDuplicate", p.IsReturnDuplicate, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "IsReturnDuplicate = @IsReturnDuplicate");
                    }

                    strLastAction = "MarkedForReturnReason";
                    // The two marked-for-return reasons and the manual return routing number are
                    // written only for forward items; for other types they are skipped without
                    // error.
                    if (p.MarkedForReturnReason != null && p.ItemIdentifier.ItemType == EItemType.ForwardItem)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@MarkedForReturnReason", p.MarkedForReturnReason));
                        DbCommon.AppendUpdateSet(ref sbCommand, "MarkedForReturnReason = @MarkedForReturnReason");
                    }

                    strLastAction = "MarkedForReturnCatalystReason";
                    if (p.MarkedForReturnCatalystReason != null && p.ItemIdentifier.ItemType == EItemType.ForwardItem)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@MarkedForReturnCatalystReason", p.MarkedForReturnCatalystReason, 3, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "MarkedForReturnCatalystReason = @MarkedForReturnCatalystReason");
                    }

                    strLastAction = "ManualReturnRoutingNum";
                    if (p.ManualReturnRoutingNum != null && p.ItemIdentifier.ItemType == EItemType.ForwardItem)
                    {
                        // Bound trimmed, with a declared size of 9; it was validated earlier in
                        // its untrimmed form.
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@ManualReturnRoutingNum", p.ManualReturnRoutingNum.Trim(), 9, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "ManualReturnRoutingNum = @ManualReturnRoutingNum");
                    }

                    strLastAction = "MatchAccountNum";
                    if (p.MatchAccountNum != null)
                    {
                        // MatchAccountNum is written for every item type and trimmed first; a
                        // non-null but blank value becomes an empty string in the column.
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@MatchAccountNum", p.MatchAccountNum.Trim(), 20, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "MatchAccountNum = @MatchAccountNum");
                    }

                    strLastAction = "ReturnError";
                    if (p.ReturnError != null )
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@ReturnError", (int)p.ReturnError, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "ReturnError = @ReturnError");
                    }

                    strLastAction = "ChannelID";
                    if (p.ChannelID != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@ChannelID", (int)p.ChannelID, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "ChannelID = @ChannelID");
                    }

                    strLastAction = "ItemChannelID";
                    if (p.ItemChannelID != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemChannelID", (int)p.ItemChannelID, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "ItemChannelID = @ItemChannelID");
                    }

                    strLastAction = "FrontImageDataLength";
                    if (p.FrontImageDataLength != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsInt("@FrontImageDataLength", (int)p.FrontImageDataLength, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "FrontImageDataLength = @FrontImageDataLength");
                    }

                    strLastAction = "RearImageDataLength";
                    if (p.RearImageDataLength != null)
                    {
                        cmdSql.Parameters.Add(SqlParameterEx.CreateAsInt("@RearImageDataLength", (int)p.RearImageDataLength, ParameterDirection.Input));
                        DbCommon.AppendUpdateSet(ref sbCommand, "RearImageDataLength = @RearImageDataLength");
                    }

                    strLastAction = "VendorIdentifier";
                    // VendorIdentifier is written only for return items that also have a
                    // ReturnError, and then even when VendorIdentifier itself is null.
                    if (p.ItemIdentifier.ItemType == EItemType.ReturnItem)
                    {
                        if (p.ReturnError != null)
                        {
                            cmdSql.Parameters.Add(SqlParameterEx.CreateAsVarChar("@VendorIdentifier", p.VendorIdentifier, 4, ParameterDirection.Input));
                            DbCommon.AppendUpdateSet(ref sbCommand, "VendorIdentifier = @VendorIdentifier");
                        }
                    }

                    // LastUpdated and UserID are always added, so the SET list is never empty even
                    // if none of the optional fields above applied.
                    DbCommon.AppendUpdateSet(ref sbCommand, "LastUpdated = GETDATE()");

                    strLastAction = "UserID";
					cmdSql.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", p.UserID, ParameterDirection.Input));
					DbCommon.AppendUpdateSet(ref sbCommand, "UserID = @UserID");
					// The key is bound from ItemIdentifier.ID, whichever item type it belongs to;
					// the matching table and column come from the switch below.
					cmdSql.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemID", p.ItemIdentifier.ID, ParameterDirection.Input));

					// Builds the row filter for the reservation mode. For a forward item with
					// RequireReservation the tail reads " FROM _X937_25_Item INNER JOIN _InUse ON
					// _InUse.ItemID=_X937_25_Item.ItemID WHERE _X937_25_Item.ItemID = @ItemID", so
					// the row matches only while an _InUse row exists for it.
					switch (p.Reservation)
					{
						case EReservation.RequireReservation:
							// The key column is qualified with the table name because _InUse has a
							// column with the same name.
							sbCommand.AppendFormat(" FROM {0} INNER JOIN _InUse ON _InUse.{1}={0}.{1}", GetItemTable(p.ItemIdentifier.ItemType)
                               , GetIDColumn(p.ItemIdentifier.ItemType));
							sbCommand.AppendFormat(" WHERE {0}.{1} = @ItemID", GetItemTable(p.ItemIdentifier.ItemType)
                                , GetIDColumn(p.ItemIdentifier.ItemType));
							break;

						case EReservation.RequireNoReservation:
							// RequireNoReservation matches the row only while no _InUse row
							// exists; the unqualified key column inside the subquery refers to
							// _InUse.
							sbCommand.AppendFormat(" WHERE NOT EXISTS (SELECT {0} FROM _InUse WHERE {0} = @ItemID) ", GetIDColumn(p.ItemIdentifier.ItemType));
							sbCommand.AppendFormat(" AND {0} = @ItemID", GetIDColumn(p.ItemIdentifier.ItemType));
							break;

						case EReservation.NoRequirement:
						default:
							// NoRequirement, and any unrecognized mode, filter on the key alone
							// and ignore _InUse.
							sbCommand.AppendFormat(" WHERE {0} = @ItemID", GetIDColumn(p.ItemIdentifier.ItemType));
							break;
					}

                    // Produces "UPDATE <table> <SET list><filter>", so a forward item's statement
                    // starts with "UPDATE _X937_25_Item".
                    string sql = String.Format("UPDATE {0} {1} ", GetItemTable(p.ItemIdentifier.ItemType), sbCommand.ToString());
                    // The statement and parameters are traced before they run, so a failing
                    // statement is still recorded.
                    DbCommon.TraceSQL(o, sql, "UpdateItem", cmdSql.Parameters);
                    cmdSql.CommandText = sql;

                    // Created just before the execute so the traced benchmark covers only the
                    // execute call.
                    Benchmark benchmarks = new Benchmark();
                    int numItems = cmdSql.ExecuteNonQueryWithRetry(o);
                    DbCommon.TraceSQLBenchmark(o, sql, "UpdateItem", benchmarks);

                    // No row changed. The reason is taken from the reservation mode, so in the two
                    // reservation modes a missing item is also reported as a reservation problem
                    // rather than ItemNotFound.
                    if (numItems == 0)
                    {
                        switch (p.Reservation)
                        {
                            case EReservation.RequireReservation: throw new X9Exception(ResultCode.ItemNotReserved, "");
                            case EReservation.RequireNoReservation: throw new X9Exception(ResultCode.ItemAlreadyReserved, "");
                            case EReservation.NoRequirement:
                            default: throw new X9Exception(ResultCode.ItemNotFound, "");
                                
                        }
                        
                    }
                    else if (numItems > 1)
                    {
                        throw new X9Exception(ResultCode.TooManyItemsUpdated, string.Format("{0} items were updated, when only 1 should have been", numItems));
                    }
                }
            }
            catch (X9Exception e)
            {
				// Re-throws with the same result code and adds the item type and ID to the
				// message; this also catches the X9Exceptions thrown inside the try.
				throw new X9Exception(e.Result, string.Format("Error updating item {0}. {1} ({2} {3})", e.Result, e.Message, p.ItemIdentifier.ItemType, p.ItemIdentifier.ID));
            }
            catch (Exception e)
            {
                // Matches the message text LINQ uses when First or Single runs on an empty
                // sequence and reports it as a missing item.
                if (e.Message == "Sequence contains no elements")
                {
                    throw new X9Exception(ResultCode.ItemNotFound, string.Format("Item {0} does not exist for {1}", p.ItemIdentifier.ID, p.ItemIdentifier.ItemType));
                }
                else
                {
                    // Any other failure goes to HandleException with the last recorded stage
                    // attached.
                    DbCommon.HandleException(e, o, "Last action:" + strLastAction);
                }
            }
            finally
            {
                // Runs on every path, including the early return when nothing is populated.
                o.Connection.Close();
            }
        }

        /// <summary>
        /// Carries the inputs and outputs of ReMatchItem. ReturnItemID, UserID, the matched and
        /// unmatched status and category, the overrides and MatchingRoutingNum are sent to the
        /// procedure; the last six nullable properties are sent in and then replaced with the
        /// procedure's output values.
        /// </summary>
        public class MatchParams
        {
            public long ReturnItemID { get; set; }
            public int? UserID { get; set; }
            public EItemStatus MatchedStatus { get; set; }
            public int MatchedCategoryID { get; set; }
            public EItemStatus UnmatchedStatus { get; set; }
            public int UnmatchedCategoryID { get; set; }
            public string OverrideSequenceNum32 { get; set; }
            public DateTime? OverrideBankDate35 { get; set; }
            public string OverrideSequenceNum35 { get; set; }
            public string MatchingRoutingNum { get; set; }
            public int? ItemCategoryID { get; set; }
            public EItemStatus? ItemStatus { get; set; }
            public EReturnClearingStatus? ReturnStatus { get; set; }
            public EMatchType? MatchType { get; set; }
            public long? MatchItemID { get; set; }
            public long? MatchReturnID { get; set; }
        }

        /// <summary>
        /// Calls _X937_31_ReturnItem_ReMatch for one return item and writes the procedure's outputs
        /// back into p. Returns true only when the execute reports exactly one affected row; on a
        /// handled failure it keeps its start value of true.
        /// </summary>
        public static bool ReMatchItem(SqlOptions o, ref MatchParams p)
        {
            bool success = true;
            try
            {
                // Unlike UpdateItem, the resolved ID is stored without .Value, so a null result is
                // passed on as a null @UserID.
                p.UserID = DbUser.GetUserID(o, p.UserID, null);

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_X937_31_ReturnItem_ReMatch", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;

                        cn.Open();
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", p.UserID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", p.ReturnItemID, ParameterDirection.Input));

                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UnmatchedStatus", (int)p.UnmatchedStatus, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UnmatchedCategoryID", p.UnmatchedCategoryID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@MatchedStatus", (int)p.MatchedStatus, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@MatchedCategoryID", p.MatchedCategoryID, ParameterDirection.Input));
                        // The bank-date override is always sent, even when null, while the two
                        // sequence overrides are added only when they hold non-whitespace text;
                        // otherwise the procedure uses its own defaults.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@OverrideBankDate35", p.OverrideBankDate35));
                        if (!String.IsNullOrWhiteSpace(p.OverrideSequenceNum35))
                        {
                            cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@OverrideSequenceNum35", p.OverrideSequenceNum35, 15, ParameterDirection.Input));
                        }
                        if (!String.IsNullOrWhiteSpace(p.OverrideSequenceNum32))
                        {
                            cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@OverrideSequenceNum32", p.OverrideSequenceNum32, 15, ParameterDirection.Input));
                        }
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@MatchRoutingNum", p.MatchingRoutingNum, 9, ParameterDirection.Input));

                        // InputOutput parameters send the current values and receive the
                        // procedure's results. Null enum properties are sent as null ints.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemCategoryID", p.ItemCategoryID, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemStatus", p.ItemStatus == null ? null : (int?)p.ItemStatus.Value, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ReturnStatus", p.ReturnStatus == null ? null : (int?)p.ReturnStatus.Value, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@MatchType", p.MatchType == null ? null : (int?)p.MatchType.Value, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@MatchItemID", p.MatchItemID, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@MatchReturnID", p.MatchReturnID, ParameterDirection.InputOutput));

                        long? numRows = cmd.ExecuteNonQueryWithRetry(o);

                        // The output ints are cast back to nullable enums, so a null output stays
                        // null instead of becoming the enum's zero value.
                        p.ItemCategoryID = cmd.OutputAsInt("@ItemCategoryID");
                        p.ItemStatus = (EItemStatus?)cmd.OutputAsInt("@ItemStatus");
                        p.ReturnStatus = (EReturnClearingStatus?)cmd.OutputAsInt("@ReturnStatus");
                        p.MatchType = (EMatchType?)cmd.OutputAsInt("@MatchType");
                        p.MatchItemID = cmd.OutputAsLong("@MatchItemID");
                        p.MatchReturnID = cmd.OutputAsLong("@MatchReturnID");

                        // The row count is what ExecuteNonQuery reports for the procedure call,
                        // which depends on how the procedure reports affected rows.
                        success = (numRows == 1);
                    }
                }

            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return success;
        }

        /// <summary>
        /// Calls _ItemEx_UPDATE_ReviewOrder for one item, with the user resolved from o.UserID and
        /// the reservation mode sent as an int for the procedure to apply. Returns true only for
        /// exactly one affected row.
        /// </summary>
        public static bool SetReviewOrder(SqlOptions o, ItemIdentifier item, EReservation reservation)
        {
            bool success = true;
            try
            {
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_ItemEx_UPDATE_ReviewOrder", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;

                        cn.Open();
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, o.UserID, null), ParameterDirection.Input));
                        cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(item));
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Reservation", (int)reservation, ParameterDirection.Input));

                        success = (cmd.ExecuteNonQueryWithRetry(o) == 1);
                    }
                }
            }
            catch (Exception e)
            {
				DbCommon.HandleException(e, o);
            }
            return success;
        }

        /// <summary>
        /// Writes the _ItemEx extension fields through _ItemEx_UPDATE on the shared connection.
        /// Returns true without touching the database when nothing is populated, otherwise true
        /// only when exactly one row is affected.
        /// </summary>
        public static bool UpdateItemEx(SqlOptions o, ItemUpdateExInfo p)
        {
            bool success = true;
            try
            {
                if (!p.IsPopulated()) return true;

				int? userID = DbUser.GetUserID(o, p.UserID, null);

				int? endUserID = null;
				// For example, if the resolved ID equals X9Settings.WebsiteUserID, @EndUserID
				// stays null; for any other ID the caller's original p.UserID, not the resolved
				// one, is sent as @EndUserID.
				if (userID != X9Settings.ServiceUserID
					&& userID != X9Settings.WebsiteUserID
					&& userID != X9Settings.DatabaseUserID)
				{
					//if user id wasn't a systems user, assume it was an end user
					endUserID = p.UserID;
				}
								
                o.Connection.Open();
                // Uses the shared connection and its current transaction, so this update commits
                // or rolls back with whatever else runs in that transaction.
                using (SqlCommand cmd = new SqlCommand("_ItemEx_UPDATE", o.Connection.SqlConn, o.Connection.SqlTrans))
                {
                    cmd.CommandType = CommandType.StoredProcedure;

					cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", userID, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@EndUserID", endUserID, ParameterDirection.Input));
                    cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(p.ItemIdentifier));
					cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Reservation", (int)p.Reservation, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@PayeeName", p.PayeeName, 40, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@MakerName", p.MakerName, 50, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReviewOrder", p.ReviewOrder, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@Processed", p.Processed, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@ManuallyProcessed", p.ManuallyProcessed, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@AccessedBy", p.AccessedBy, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsSplitPaymentSuspect", p.IsSplitPaymentSuspect, ParameterDirection.Input));

                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsPaperCapture", p.IsPaperCapture, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@PaperCaptureGenLetter", p.PaperCaptureGenLetter, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@PaperCaptureFileName", p.PaperCaptureFileName, 256, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@PaperCaptureSourceGL", p.PaperCaptureSourceGL, 50, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@CarConf", p.CarConf, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@MicrConf", p.MicrConf, ParameterDirection.Input));

                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@PaperCaptureUserID", p.PaperCaptureUserID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@FrontImageFileName", p.FrontImageFileName, 50, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@RearImageFileName", p.RearImageFileName, 50, ParameterDirection.Input));

                    // LastSplitCategoryID is sent only in this system mode; in other modes the
                    // procedure gets no such parameter.
                    if (X9Settings.SystemMode == ESystemMode.ReturnDeposits_Routing_InReturns_OutForwards)
                    {
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@LastSplitCategoryID", p.LastSplitCategoryID, ParameterDirection.Input));
                    }

                    // A deposit date is sent only when its year is after 2010; for example
                    // 2009-12-31 or DateTime.MinValue is left out and the procedure uses its
                    // default, while 2011-01-05 is sent as smalldatetime.
                    if (p.DepositDate.HasValue)
                    {
                        if (p.DepositDate.Value.Year > 2010)
                        {
                            cmd.Parameters.Add(SqlParameterEx.CreateAsSmallDateTime("@DepositDate", p.DepositDate, ParameterDirection.Input));
                        }
                    }
					// Same year filter as DepositDate, applied to the check date.
					if(p.CheckDate.HasValue)
					{
						if (p.CheckDate.Value.Year > 2010)
						{
							cmd.Parameters.Add(SqlParameterEx.CreateAsSmallDateTime("@CheckDate", p.CheckDate, ParameterDirection.Input));
						}
					}

                    // Close and routing statuses are added only when set, so the procedure can
                    // tell "not supplied" from a value.
                    if (p.CloseStatus != null)
                    {
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@CloseStatus", (int)p.CloseStatus, ParameterDirection.Input));
                    }
                    if (p.RoutingStatus != null)
                    {
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@RoutingStatus", (int)p.RoutingStatus, ParameterDirection.Input));
                    }

					// Exactly one affected row means success; a handled failure leaves the start
					// value of true.
					success = (cmd.ExecuteNonQueryWithRetry(o) == 1);
                }

            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            finally
            {
                // Closes the shared connection opened above, also after a failure.
                o.Connection.Close();
            }
            return success;
        }


        #endregion

		#region UpdateAuxOnUs


		/// <summary>
		/// This is called from the other UpdateItem to update the item 33.  It is made a seperate member so that all calling code can stay the same. 
        /// This member does not throw an error when no rows are updated. Not all calling procedures set all of the fields.
		/// </summary>
		private static bool UpdateItem33(SqlOptions o, ItemUpdateInfo p)
		{
			// Starts as true, so a handled failure still returns true to the caller.
			bool success = true;

            try
            {
                // Return items only; any other type returns true at once without opening a
                // connection.
                if (p.ItemIdentifier.ItemType != EItemType.ReturnItem) return true;

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_X937_33_ReturnAddendumB_UPDATE", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;

                        cn.Open();
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", p.ItemIdentifier.ReturnItemID, ParameterDirection.Input));
                        // The addendum column is bound with size 15, while OnUs and AuxOnUs in
                        // UpdateItem are bound with size 20.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AuxOnUs", p.AuxOnUs, 15, ParameterDirection.Input));

                        success = (cmd.ExecuteNonQueryWithRetry(o) == 1);
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return success;
		}

		/// <summary>
		/// Sets AuxOnUs on the return addendum row of a return item with a direct UPDATE. A null
		/// auxOnUs throws inside the try and goes to HandleException; an empty string is written.
		/// Returns true only when exactly one row changes.
		/// </summary>
		public static bool UpdateAuxOnUs33(SqlOptions o, ItemIdentifier iid, string auxOnUs)
		{
			bool success = false;

			try
			{
				if (auxOnUs == null) throw new Exception("AuxOnUs must be set");

				string sql = "UPDATE _X937_33_ReturnAddendumB SET AuxOnUs = @AuxOnUs WHERE ReturnItemID = @ReturnItemID";

                List<SqlParameter> paramList = new List<SqlParameter>();
				paramList.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", iid.ReturnItemID, ParameterDirection.Input));
				paramList.Add(SqlParameterEx.CreateAsVarChar("@AuxOnUs", auxOnUs, 15, ParameterDirection.Input));

                int? numRows = DbCommon.ExecuteSQL(o, "UpdateAuxOnUs33", sql, paramList);
                // A null row count from ExecuteSQL is not equal to 1, so it gives false.
                success = (numRows == 1);

			}
			catch (Exception e)
			{
                DbCommon.HandleException(e, o);
			}

			return success;
		}

        /// <summary>
        /// Resets a return item so it can be matched again: clears the match columns, clears maker,
        /// payee and check date in _ItemEx, deletes its notes and account rows and detaches its
        /// adjustments. The result reflects only the first UPDATE; the later statements' row counts
        /// are not checked.
        /// </summary>
        public static bool ClearFieldsForRematch(SqlOptions o, ItemIdentifier iid)
        {
            bool success = false;

            try
            {
                // Clears all four match columns in one statement, so none of the earlier match
                // references survive.
                string sql = "UPDATE _X937_31_ReturnItem SET MatchAccountNum = null, MatchItemID = null, MatchFirstItemID  =null, MatchReturnID = null " +
                    "WHERE ReturnItemID = @ReturnItemID";

                List<SqlParameter> paramList = new List<SqlParameter>();
                paramList.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", iid.ReturnItemID, ParameterDirection.Input));

                int? numRows = DbCommon.ExecuteSQL(o, "ClearFieldsForRematch", sql, paramList);
                success = (numRows == 1);
                
                
                sql = "UPDATE _ItemEx SET MakerName = null, PayeeName = null, CheckDate = null WHERE ReturnItemID = @ReturnItemID";
                paramList = new List<SqlParameter>();
                paramList.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", iid.ReturnItemID, ParameterDirection.Input));
                DbCommon.ExecuteSQL(o, "ClearFieldsForRematchEx", sql, paramList);

                
                // Notes are deleted before the _ItemAccount rows because this delete finds them
                // through _ItemAccount; once the accounts are gone the join would find no notes.
                sql = "DELETE _AccountNote from _X937_31_ReturnItem as I INNER JOIN _ItemAccount as A on A.ReturnItemID = I.ReturnItemID " +
                       "INNER JOIN _AccountNote as N on N.ItemAccountID = A.ItemAccountID " +
                       "WHERE COALESCE(N.PostingNoteStatus, -1) != 3 " +
                       "AND I.ReturnItemID = @ReturnItemID";

                paramList = new List<SqlParameter>();
                paramList.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", iid.ReturnItemID, ParameterDirection.Input));
                DbCommon.ExecuteSQL(o, "ClearFieldsForRematchNote", sql, paramList);

                // Adjustments stay, but their ItemAccountID is cleared before the account rows are
                // deleted, so no adjustment keeps pointing at a removed account.
                sql = "UPDATE _ItemAdjustment SET ItemAccountID = NULL WHERE ReturnItemID = @ReturnItemID";
                paramList = new List<SqlParameter>();
                paramList.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", iid.ReturnItemID, ParameterDirection.Input));
                DbCommon.ExecuteSQL(o, "ClearFieldsForRematchAdjustment", sql, paramList);
                

                // Member-account rows for the item are deleted before the _ItemAccount rows, the
                // last statement in the sequence.
                sql = "DELETE _ItemMemberAccount from _X937_31_ReturnItem as I INNER JOIN _ItemMemberAccount as A on A.ReturnItemID = I.ReturnItemID " +
                      "WHERE I.ReturnItemID = @ReturnItemID";

                paramList = new List<SqlParameter>();
                paramList.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", iid.ReturnItemID, ParameterDirection.Input));
                DbCommon.ExecuteSQL(o, "ClearFieldsForRematchMemberAccount", sql, paramList);


                sql = "DELETE _ItemAccount from _X937_31_ReturnItem as I INNER JOIN _ItemAccount as A on A.ReturnItemID = I.ReturnItemID " +
                      "WHERE I.ReturnItemID = @ReturnItemID";

                paramList = new List<SqlParameter>();
                paramList.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", iid.ReturnItemID, ParameterDirection.Input));
                DbCommon.ExecuteSQL(o, "ClearFieldsForRematchAccount", sql, paramList);

            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }

            return success;
        }
		#endregion

		#region Queue


		/// <summary>
		/// Calls _Item_UpdateQueue to move one item to a category, with an optional routing rule
		/// and status. ItemCategoryID is always sent, even when null; RoutingRule and ItemStatus
		/// are sent only when set. Returns true only for exactly one affected row.
		/// </summary>
		public static bool SetQueueInfo(SqlOptions o, ItemUpdateInfo p)
		{
			bool success = true;
			try
			{
				using (SqlConnection cn = new SqlConnection(o.ConnectionString))
				{
					using (SqlCommand cmd = new SqlCommand("_Item_UpdateQueue", cn))
					{
						cmd.CommandType = CommandType.StoredProcedure;

						cn.Open();

						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, p.UserID, null), ParameterDirection.Input));
						cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(p.ItemIdentifier));
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Reservation", (int)p.Reservation, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemCategoryID", p.ItemCategoryID, ParameterDirection.Input));
                        if (p.RoutingRule != null)
                        {
                            cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@RoutingRule", (int)p.RoutingRule, ParameterDirection.Input));
                        }
                        if (p.ItemStatus != null)
                        {
                            cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemStatus", (int)p.ItemStatus, ParameterDirection.Input));
                        }

						success = (cmd.ExecuteNonQueryWithRetry(o) == 1);
					}
				}
			}
			catch (Exception e)
			{
				DbCommon.HandleException(e, o);
			}
			return success;
		}

        private static void SetReviewCriteriaParams(SqlCommand cmd, ItemIdentifier iid, ReviewCriteria p)
        {
            if (p.CurrentUser)
            {
                cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", p.UserID.Value, ParameterDirection.Input));
            }
            cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@Reservation", (int)p.Reservation, ParameterDirection.Input));
            cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@CurrItemID", iid.ForwardItemID, ParameterDirection.Input));
            cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@CurrReturnItemID", iid.ReturnItemID, ParameterDirection.Input));
            cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@CurrCreditItemID", iid.CreditItemID, ParameterDirection.Input));
            if (p.ItemStatus != null)
            {
                cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemStatus", (int)p.ItemStatus, ParameterDirection.Input));
            }
            cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@DuplicatesOnly", p.DuplicatesOnly, ParameterDirection.Input));
            // FileID is sent only when positive, so 0 or a negative value means no file filter.
            if (p.FileID > 0)
            {
                cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", p.FileID, ParameterDirection.Input));
            }
            cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@CLID", p.CLID, ParameterDirection.Input));
            cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@BundleID", p.BundleID, ParameterDirection.Input));
            cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemCategoryID", p.ItemCategoryID, ParameterDirection.Input));
            cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@LastReviewOrder", p.LastReviewOrder, ParameterDirection.Input));
            // A day filter becomes a span from midnight to the end of that day and also sets
            // @IsIncoming; for example 5 March gives 00:00 to the AtEndOfDay value on 5 March.
            if (p.Day != null)
            {
                cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@StartDate", ((DateTime)p.Day).AtMidnight()));
                cmd.Parameters.Add(SqlParameterEx.CreateAsDateTime("@EndDate", ((DateTime)p.Day).AtEndOfDay()));
                cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsIncoming", true, ParameterDirection.Input));
            }
        }

		/// <summary>
		/// Asks _GetNextItem for the item after iid that meets the review criteria. The result
		/// carries whichever of the three next IDs the procedure sets; if none is found, or the
		/// call fails and HandleException returns, all three stay null.
		/// </summary>
		public static ItemIdentifier GetNextItem(SqlOptions o, ItemIdentifier iid, ReviewCriteria p)
		{
            ItemIdentifier retID = new ItemIdentifier();
			try
			{
                // Resolved first because SetReviewCriteriaParams reads p.UserID.Value when
                // CurrentUser is set; the resolved ID is also left on p for the caller.
                p.UserID = DbUser.GetUserID(o, p.UserID, null);
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
				{
                    using (SqlCommand cmd = new SqlCommand("_GetNextItem", cn))
					{
						cmd.CommandType = CommandType.StoredProcedure;
						cn.Open();

                        SetReviewCriteriaParams(cmd, iid, p);

                        // The three next IDs go in as null and come back filled only when a next
                        // item is found.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@NextItemID", null, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@NextReturnItemID", null, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@NextCreditItemID", null, ParameterDirection.InputOutput));

						cmd.ExecuteNonQueryWithRetry(o);

                        retID.ForwardItemID = cmd.OutputAsLong("@NextItemID");
                        retID.ReturnItemID = cmd.OutputAsLong("@NextReturnItemID");
                        retID.CreditItemID = cmd.OutputAsLong("@NextCreditItemID");
					}
				}
			}
			catch (Exception e)
			{
				DbCommon.HandleException(e, o);
			}
			return retID;
		}

		/// <summary>
		/// Reads return items waiting in the routing category into ItemRoutingInfo objects,
		/// optionally limited to one file or one return item. When originalCashLetterDateOverride
		/// has a value it replaces the OriginalCashLetterDate column on every row.
		/// </summary>
		public static List<ItemRoutingInfo> GetRoutingItems(SqlOptions o, long? fileID, long? returnItemID, DateTime? originalCashLetterDateOverride)
		{
            List<ItemRoutingInfo> list = new List<ItemRoutingInfo>();

            try
            {
                // The waiting category comes from RoutingRules, so unloaded settings stop the call
                // before any SQL is sent.
                if (X9Settings.RoutingRules == null)
                {
                    throw new Exception("Settings not loaded properly.");
                }

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_ItemEx_GetRoutingItems", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        // Passes 50 as @Top; the procedure decides how that limits the rows
                        // returned.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Top", 50, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@RoutingCategoryID", X9Settings.RoutingRules.WaitingItemCategoryID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", returnItemID, ParameterDirection.Input));

                        cn.Open();

                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                ItemRoutingInfo rip = new ItemRoutingInfo();
                                rip.ItemCategoryID = dr.GetInt("ItemCategoryID");
                                rip.PrimaryItemCategoryID = dr.GetInt("PrimaryItemCategoryID");
                                rip.ItemIdentifier.ReturnItemID = dr.GetLongOrNull("ReturnItemID");
                                // A null RoutingRule column falls back to 11, a null MatchType to
                                // _99NoMatch, and a null ReturnStatus to 0.
                                rip.RoutingRule = (ERoutingRule?)dr.GetInt("RoutingRule", 11);
                                rip.MatchType = (EMatchType?)dr.GetInt("MatchType", (int)EMatchType._99NoMatch);
                                rip.ReturnStatus = (EReturnClearingStatus?)dr.GetInt("ReturnStatus", 0);
                                rip.MatchDepositAccountNum = dr.GetString("MatchAccountNum");
                                rip.MatchFirstItemID = dr.GetLongOrNull("MatchFirstItemID");
                                rip.ReturnDepositAccountNum = dr.GetString("BOFDDepAccountNum");
                                rip.ItemAmount = dr.GetDecimal("ItemAmt");
                                rip.RoutingNum = dr.GetString("RoutingNum");
                                rip.CheckDigit = dr.GetString("CheckDigit");
                                rip.CheckNum = dr.GetString("CheckNum");
                                rip.CheckDate = dr.GetDateTime("CheckDate");
                                rip.CheckAccountNum = dr.GetString("AccountNum");
                                rip.ReturnReasonCode = dr.GetChar("ReturnReason");
                                rip.PayorBankName = dr.GetString("PayorBankName");
                                rip.PayeeName = dr.GetString("PayeeName");
                                rip.SequenceNum = dr.GetString("SequenceNum");
                                rip.BOFDSequenceNum = dr.GetString("BOFDSequenceNum");
                                rip.AccessNumber = dr.GetString("AccessNumber");
                                rip.ReturnRef = dr.GetLongOrNull("RefurnRef");
                                rip.RRN = dr.GetString("RRN");
                                if (originalCashLetterDateOverride.HasValue)
                                {
                                    rip.OriginalCashLetterDate = originalCashLetterDateOverride;
                                }
                                else
                                {
                                    rip.OriginalCashLetterDate = dr.GetDateTime("OriginalCashLetterDate");
                                }
                                rip.OriginalRoutingNum = dr.GetString("OriginalRoutingNum");
                                rip.OriginalItemAmount = dr.GetDecimal("OriginalItemAmount");
                                rip.ItemChannelID = dr.GetInt("ItemChannelID");
                                rip.ItemChannelShortName = dr.GetString("ItemChannelShortName");
                                // The split fields are read from the Current* columns, so they
                                // describe the item's current split portion rather than the whole
                                // item.
                                rip.SplitItemAmount = dr.GetDecimal("CurrentItemAmount");
                                rip.SplitAccountNum = dr.GetString("CurrentAccountNum");
                                rip.SplitItemAccountID = dr.GetLongOrNull("CurrentItemAccountID");
                                rip.SplitAccountType = dr.GetString("CurrentAccountType");
                                rip.SplitAccountSubType = dr.GetString("CurrentAccountSubType");
                                rip.IsSplit = dr.GetBoolean("IsSplit", false);
                                rip.PreviousItemCategoryID = dr.GetInt("PreviousItemCategoryID");
                                rip.IsReturnDuplicate = dr.GetBoolean("IsReturnDuplicate");
                                rip.DepositDate = dr.GetDateTime("DepositDate");
                                rip.ChargedOffStatus = (EChargedOffStatus?)dr.GetInt("CurrentChargedOffStatus", (int)EChargedOffStatus._0Normal);
                                rip.CashLetterBusinessDate = dr.GetDateTime("CashLetterBusinessDate");
                                rip.IsPaperCapture = dr.GetBoolean("IsPaperCapture", false);
                                rip.PaperCaptureGenLetter = dr.GetBoolean("PaperCaptureGenLetter", false);
                                rip.PaperCaptureSourceGL = dr.GetString("PaperCaptureSourceGL");

                                list.Add(rip);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // On a single-try options object, an exception whose message contains "timeout" is
                // swallowed and the rows read so far are returned; with more tries, or any other
                // message, the exception goes to HandleException.
                if (o.NumberOfTries != 1 || !e.Message.Contains("timeout"))
                {
                    DbCommon.HandleException(e, o);
                }
            }
            return list;
		}

		/// <summary>
		/// Reads the items of one file that have a given status and fills only PaperCaptureUserID,
		/// SequenceNum and ForwardItemID on each result; every other field keeps its default.
		/// </summary>
		public static List<ItemRoutingInfo> GetItemsForFileByStatus(SqlOptions o, long? fileID, EItemStatus status)
		{
            List<ItemRoutingInfo> list = new List<ItemRoutingInfo>();

            try
            {
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_ItemEx_GetItemsForFileByStatus", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemStatus", (int)status, ParameterDirection.Input));

                        cn.Open();
                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                ItemRoutingInfo rip = new ItemRoutingInfo();
                                rip.PaperCaptureUserID = dr.GetInt("PaperCaptureUserID");
                                rip.SequenceNum = rip.SequenceNum = dr.GetString("SequenceNum");
                                rip.ItemIdentifier.ForwardItemID = dr.GetLongOrNull("ItemID");
                                list.Add(rip);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Same timeout rule as GetRoutingItems: on a single-try options object a timeout
                // gives back whatever rows were read.
                if (o.NumberOfTries != 1 || !e.Message.Contains("timeout"))
                {
                    DbCommon.HandleException(e, o);
                }
            }
            return list;
		}

        /// <summary>
        /// Concatenates the Presented items of the file and then its WaitingReview items, each from
        /// its own query, so Presented items always come first in the list.
        /// </summary>
        public static List<ItemRoutingInfo> GetItemsForReVerify(SqlOptions o, long? fileID)
        {
            List<ItemRoutingInfo> list = new List<ItemRoutingInfo>();

            try
            {
                // The first call's list replaces the empty one made above, and the second list is
                // appended to it.
                list = GetItemsForFileByStatus(o, fileID, EItemStatus.Presented);
                list.AddRange(GetItemsForFileByStatus(o, fileID, EItemStatus.WaitingReview));
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return list;
        }

        public static List<ItemRoutingInfo> GetRoutingForwardItems(SqlOptions o, long? fileID, long? itemID)
        {
            List<ItemRoutingInfo> list = new List<ItemRoutingInfo>();

            try
            {
                if (X9Settings.RoutingRules == null)
                {
                    throw new Exception("Settings not loaded properly.");
                }

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_ItemEx_GetRoutingForwardItems", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Top", 50, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@RoutingCategoryID", X9Settings.RoutingRules.WaitingItemCategoryID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemID", itemID, ParameterDirection.Input));

                        cn.Open();

                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                ItemRoutingInfo rip = new ItemRoutingInfo();
                                rip.ItemCategoryID = dr.GetInt("ItemCategoryID");
                                rip.ItemIdentifier.ForwardItemID = dr.GetLongOrNull("ItemID");
                                // Same null fallbacks as the return-item reader: 11 for
                                // RoutingRule and _99NoMatch for MatchType.
                                rip.RoutingRule = (ERoutingRule?)dr.GetInt("RoutingRule", 11);
                                rip.MatchType = (EMatchType?)dr.GetInt("MatchType", (int)EMatchType._99NoMatch);
                                rip.ReturnDepositAccountNum = dr.GetString("BOFDDepAccountNum");
                                rip.ItemAmount = dr.GetDecimal("ItemAmt");
                                rip.RoutingNum = dr.GetString("RoutingNum");
                                rip.CheckDigit = dr.GetString("CheckDigit");
                                rip.CheckNum = dr.GetString("CheckNum");
                                rip.CheckDate = dr.GetDateTime("CheckDate");
                                rip.CheckAccountNum = dr.GetString("AccountNum");
                                rip.ReturnReasonCode = dr.GetChar("ReturnReason");
                                rip.PayorBankName = dr.GetString("PayorBankName");
                                rip.PayeeName = dr.GetString("PayeeName");
                                rip.SequenceNum = dr.GetString("SequenceNum");
                                rip.BOFDSequenceNum = dr.GetString("BOFDSequenceNum");
                                rip.AccessNumber = dr.GetString("AccessNumber");
                                rip.ReturnRef = dr.GetLongOrNull("RefurnRef");
                                rip.RRN = dr.GetString("RRN");
                                rip.OriginalCashLetterDate = dr.GetDateTime("OriginalCashLetterDate");
                                rip.OriginalRoutingNum = dr.GetString("OriginalRoutingNum");
                                rip.OriginalItemAmount = dr.GetDecimal("OriginalItemAmount");
                                rip.ItemChannelID = dr.GetInt("ItemChannelID");
                                rip.ItemChannelShortName = dr.GetString("ItemChannelShortName");
                                rip.OnUs = dr.GetString("OnUs");
                                rip.AuxOnUs = dr.GetString("AuxOnUs");
                                rip.TransCode = dr.GetString("TransCode");
                                rip.DepositDate = dr.GetDateTime("DepositDate");
                                rip.CashLetterBusinessDate = dr.GetDateTime("CashLetterBusinessDate");


                                list.Add(rip);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Timeouts on single-try options are swallowed here as well, and the partial list
                // is returned.
                if (o.NumberOfTries != 1 || !e.Message.Contains("timeout"))
                {
                    DbCommon.HandleException(e, o);
                }
            }
            return list;
        }

		#endregion

        /// <summary>
        /// Returns the check digit of the first row found for the return item, or null when there
        /// is no row or the call fails.
        /// </summary>
        public static string GetCheckDigit(SqlOptions o, ItemIdentifier iid)
        {
            string result = null;
            try
            {
                string sql = "SELECT CheckDigit FROM _X937_31_ReturnItem WHERE ReturnItemID=@ReturnItemID";
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(sql, cn))
                    {
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", iid.ReturnItemID, ParameterDirection.Input));
                        cn.Open();
                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                result = dr.GetString("CheckDigit");
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return result;
        }

		/// <summary>
		/// Reads DepositDate from the _ItemEx row of the return item; null when there is no row,
		/// the column is null or the call fails.
		/// </summary>
		public static DateTime? GetDepositDate(SqlOptions o, ItemIdentifier iid)
		{
            DateTime? result = null;
            try
            {

                string sql = "SELECT DepositDate FROM _ItemEx WHERE ReturnItemID=@ReturnItemID";
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(sql, cn))
                    {
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", iid.ReturnItemID, ParameterDirection.Input));
                        cn.Open();
                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                result = dr.GetDateTimeOrNull("DepositDate");
                                break;
                            }
                        }
                    }
                }

            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return result;
		}

        /// <summary>
        /// Gets the account num from the item id
        /// </summary>
        public static string GetAccountNum(SqlOptions o, ItemIdentifier iid)
        {
            // Only the first row is read; null when the return item has no row.
            string result = null;
            try
            {

                string sql = "SELECT AccountNum FROM _X937_31_ReturnItem WHERE ReturnItemID=@ReturnItemID";
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(sql, cn))
                    {
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", iid.ReturnItemID, ParameterDirection.Input));
                        cn.Open();
                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                result = dr.GetString("AccountNum");
                                break;
                            }
                        }
                    }
                }

            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return result;
        }

        /// <summary>
        /// The count includes the item being checked, so true means the ReturnRef appears on at
        /// least two return items: a count of 1 gives false and 2 gives true. A failed or null
        /// count gives false.
        /// </summary>
        public static bool IsDuplicateReturnRef(SqlOptions o, long returnRef)
        {
            int? count = 0;

            try
            {
                string sql = "SELECT COUNT(ReturnItemID) AS NumReturnRefs FROM _X937_31_ReturnItem where ReturnRef = @ReturnRef";

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(sql, cn))
                    {
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnRef", returnRef, ParameterDirection.Input));

                        cn.Open();
                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                count = dr.GetInt("NumReturnRefs");
                                break;
                            }
                        }

                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }

            return (count > 1);
        }

        public static DateTime? GetBOFDDepositDate(SqlOptions o, ItemIdentifier iid)
        {
            // Refreshes the item history first, using options from DbCommon.GetOptions() rather
            // than o, so that the history read next includes the update.
            DbItemHistory.Update(DbCommon.GetOptions(), iid.ReturnItemID, X9Settings.MatchRoutingNum, false);

            // Reads the original history and returns its BestDepositDate, which is null when no
            // history row is found.
            var oHistory = GetOriginalHistory(o, iid.ReturnItemIDAsNeg1);
            return oHistory.BestDepositDate;
        }

		/// <summary>
		/// Calls _ItemEx_UPDATE_RoutingStatuses to move a file's items from one routing status to
		/// another, with the match type and the equalMatchType bit sent for the procedure to filter
		/// on. Returns the affected row count, or 0 when the count is null or the call fails.
		/// </summary>
		public static int UpdateRoutingStatuses(SqlOptions o, long fileID, ERoutingStatus fromRoutingStatus, ERoutingStatus toRoutingStatus, EMatchType matchType, bool equalMatchType)
		{
			int result = 0;
			try
			{
				using (SqlConnection cn = new SqlConnection(o.ConnectionString))
				{
					using (SqlCommand cmd = new SqlCommand("_ItemEx_UPDATE_RoutingStatuses", cn))
					{
						cmd.CommandType = CommandType.StoredProcedure;

						cn.Open();
						cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@FromRoutingStatus", (int)fromRoutingStatus, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@ToRoutingStatus", (int)toRoutingStatus, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@MatchType", (int)matchType, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@MatchTypeEqual", equalMatchType, ParameterDirection.Input));
						int? numRows = cmd.ExecuteNonQueryWithRetry(o);
						if (numRows != null)
						{
							result = (int)numRows;
						}
					}
				}
			}
			catch (Exception e)
			{
				DbCommon.HandleException(e, o);
			}
			return result;
		}

        /// <summary>
        /// Moves items from the waiting sub queue to the savings and checking sub queue. 
        /// </summary>
        /// <param name="o">SQL Options</param>
        /// <param name="fileID">File ID to move for</param>
        /// <returns>Number of items moved</returns>
        public static int MoveItemsToExceptionSubqueue(SqlOptions o, long fileID)
        {
            int result = 0;
            try
            {
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_ItemEx_MoveItemsToExceptionSubqueue", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;

                        cn.Open();
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));
                        // Both categories come from RoutingRules, and there is no null check on it
                        // as in GetRoutingItems, so unloaded settings fail here and go to
                        // HandleException.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@FromItemCategoryID", X9Settings.RoutingRules.WaitingItemCategoryID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ToItemCategoryID", X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID, ParameterDirection.Input));
                        // A null row count leaves the result at 0.
                        int? numRows = cmd.ExecuteNonQueryWithRetry(o);
                        if (numRows != null)
                        {
                            result = (int)numRows;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return result;
        }

        /// <summary>
        /// Calls _ItemEx_MoveItemsInFile to change the category, status and routing rule of a
        /// file's items from the given category and status. Returns the affected row count, or 0 on
        /// null or failure.
        /// </summary>
        public static int MoveItemsInFile(SqlOptions o, long fileID, int fromCategoryID, int toCategoryID, 
            EItemStatus fromStatus, EItemStatus toStatus, ERoutingRule toRoutingRule)
        {
            int result = 0;
            try
            {
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_ItemEx_MoveItemsInFile", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;

                        cn.Open();
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@FromItemCategoryID", fromCategoryID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ToItemCategoryID", toCategoryID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@FromItemStatus", (int)fromStatus, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ToItemStatus", (int)toStatus, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ToRoutingRule", (int)toRoutingRule, ParameterDirection.Input));
                        int? numRows = cmd.ExecuteNonQueryWithRetry(o);
                        if (numRows != null)
                        {
                            result = (int)numRows;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return result;
        }

        #region UpdateItemProc

        private static bool UpdateItemProc(string procName, SqlOptions o, ItemIdentifier iid, int? UserID)
        {
            bool success = false;

            try
            {
                int? endUserID;
                try
                {
                    endUserID = DbUser.GetUserID(o, UserID, null);
                    // .Value throws when the user cannot be resolved, and the wrapper below turns
                    // that into an "Invalid user id." error.
                    UserID = endUserID.Value;
                }
                catch (Exception e)
                {
                    throw new Exception("Cannot update item. Invalid user id." + e);
                }

                // Opened on the shared connection; the finally block closes it on every path.
                o.Connection.Open();
                using (SqlCommand cmd = new SqlCommand(procName, o.Connection.SqlConn))
                {
                    cmd.CommandType = CommandType.StoredProcedure;

                    // The already-resolved ID is passed through GetUserID once more before it is
                    // bound.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, UserID, null), ParameterDirection.Input));
                    cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(iid));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Reservation", 0, ParameterDirection.Input));
                    int? numItems = cmd.ExecuteNonQueryWithRetry(o);
                    if (numItems != null)
                    {
                        endUserID = numItems;
                        // Success means exactly one row was affected; a null count leaves success
                        // false.
                        success = (endUserID == 1);
                    }
                }

            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            finally
            {
                o.Connection.Close();
            }

            return success;
        }

        /// <summary>
        /// Runs _ItemEx_UPDATE_Hold through UpdateItemProc.
        /// </summary>
        public static bool UpdateHold(SqlOptions o, ItemIdentifier iid, int? UserID)
        {
            return UpdateItemProc("_ItemEx_UPDATE_Hold", o, iid, UserID);
        }


        /// <summary>
        /// Runs _ItemEx_UPDATE_CancelHold through UpdateItemProc.
        /// </summary>
        public static bool UpdateCancelHold(SqlOptions o, ItemIdentifier iid, int? UserID)
        {
            return UpdateItemProc("_ItemEx_UPDATE_CancelHold", o, iid, UserID);
        }
      

        /// <summary>
        /// Runs _ItemEx_UPDATE_IrdPrinted through UpdateItemProc.
        /// </summary>
        public static bool UpdateIrdPrinted(SqlOptions o, ItemIdentifier iid, int? UserID)
        {
            return UpdateItemProc("_ItemEx_UPDATE_IrdPrinted", o, iid, UserID);
        }

        #endregion

        /// <summary>
        /// Looks up the file, cash letter and bundle IDs that hold an item through
        /// _ItemEx_GetMajorIDs. Returns true only when a positive file ID comes back. Unlike most
        /// methods here, a failure is re-thrown after HandleException.
        /// </summary>
        public static bool GetMajorIDs(SqlOptions o, ItemIdentifier iid, out long? fileID, out long? CLID, out long? bundleID)
        {
            bool success = false;

            try
            {
                // The out parameters are set first so they are assigned on every path.
                fileID = null;
                CLID = null;
                bundleID = null;

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_ItemEx_GetMajorIDs", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cn.Open();

                        cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(iid));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", null, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@CLID", null, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@BundleID", null, ParameterDirection.InputOutput));

                        cmd.ExecuteNonQueryWithRetry(o);

                        fileID = cmd.OutputAsLong("@FileID");
                        CLID = cmd.OutputAsLong("@CLID");
                        bundleID = cmd.OutputAsLong("@BundleID");

                        // A null or non-positive file ID gives false; CLID and bundle ID are
                        // returned as found either way.
                        success = (fileID > 0);

                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
                // Re-throws the original exception, so callers see the failure even if
                // HandleException returns.
                throw; 
            }
            return success;
        }

        #region Posting

        /// <summary>
        /// Asks _fnIsPosted whether the item is already posted for this member account; true only
        /// when the function returns false. Null, meaning the item was not found, gives false and
        /// logs a warning, and any failure also gives false.
        /// </summary>
        public static bool OkToPost(SqlOptions o, ItemIdentifier iid, string memberAccount)
        {
            bool retVal = false;
            bool? functionResult = false;
            try
            {
                List<SqlParameter> paramList = new List<SqlParameter>();
                paramList.AddRange(SqlParameterEx.GetItemParameters(iid));
                paramList.Add(SqlParameterEx.CreateAsVarChar("@MemberAccount", memberAccount, 20, ParameterDirection.Input));
                functionResult = DbCommon.ExecuteFunctionAsBool(o, "_fnIsPosted", paramList);
                retVal = (functionResult == false);
                if (functionResult == null)
                {
                    retVal = false;
                    o.Log.LogWarningMessage("OkToPost returned null because item was not found. Setting OkToPost=false");
                }
            }
            catch (Exception e)
            {
                retVal = false;
                DbCommon.HandleException(e, o);
            }
            return retVal ;
        }

        /// <summary>
        /// Calls the same _fnIsPosted function without the member account; true only when it
        /// returns true, so null and failures give false.
        /// </summary>
        public static bool IsPosted(SqlOptions o, ItemIdentifier iid)
        {
            bool? functionResult = false;
            try
            {
                List<SqlParameter> paramList = new List<SqlParameter>();
                paramList.AddRange(SqlParameterEx.GetItemParameters(iid));
                functionResult = DbCommon.ExecuteFunctionAsBool(o, "_fnIsPosted", paramList);
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return (functionResult == true);
        }
        #endregion

		#region Match or Rematch

		/// <summary>
		/// Runs the rematch procedure for a file's items in the waiting category and returns its
		/// result, or 0 when that is null or the call fails.
		/// </summary>
		public static int RematchUnmatchedItems(SqlOptions o, long fileID)
		{
			int? functionResult = 0;
			try
			{
				List<SqlParameter> paramList = new List<SqlParameter>();
				// The category ID is bound as bigint here, though other methods bind it as int.
				paramList.Add(SqlParameterEx.CreateAsBigInt("@WaitingItemCategoryID", X9Settings.RoutingRules.WaitingItemCategoryID, ParameterDirection.Input));
				paramList.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));
				functionResult = DbCommon.ExecuteStoredProc(o, "_ItemEx_RematchUnmachedItems", paramList);
			}
			catch (Exception e)
			{
				DbCommon.HandleException(e, o);
			}
			return (functionResult ?? 0);
		}

        #endregion 

        /// <summary>
        /// Sets LetterGenStatus back to 1 on every return item of the file whose status is above 1;
        /// for example statuses 2 and 3 become 1, while 0 and 1 stay. Returns the number of rows
        /// changed, or 0.
        /// </summary>
        public static int RedoNotificationLetters(SqlOptions o, long fileID)
        {
            int? functionResult = 0;
            try
            {
                // The file is reached through return item, bundle and cash letter, because FileID
                // sits on the cash letter table.
                string sql = "UPDATE I SET LetterGenStatus = @Waiting " +
                    "FROM _ItemEx I " +
                    "INNER JOIN _X937_31_ReturnItem R ON R.ReturnItemID = I.ReturnItemID " +
                    "INNER JOIN _X937_20_Bundle B ON B.BundleID = R.BundleID " +
                    "INNER JOIN _X937_10_CashLetter C ON C.CLID = B.CLID " +
                    "WHERE LetterGenStatus > @Waiting " +
                    "AND FileID = @FileID";

                List<SqlParameter> paramList = new List<SqlParameter>();
                paramList.Add(SqlParameterEx.CreateAsTinyInt("@Waiting", 1, ParameterDirection.Input));
                paramList.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));
                functionResult = DbCommon.ExecuteSQL(o, "RedoNotificationLetters", sql, paramList);
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return (functionResult ?? 0);
        }

        /// <summary>
        /// Returns the ID of a return item with this ReturnRef, or null when none exists. The query
        /// has no ORDER BY, so when several items share the ref, which one comes back is not fixed.
        /// </summary>
        public static long? GetReturnItemID(SqlOptions o, long returnRef)
        {
            long? retID = null;

            try
            {
                string sql = "SELECT ReturnItemID " +
                                " FROM _X937_31_ReturnItem AS I " +
                                " WHERE I.ReturnRef = @ReturnRef";

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(sql, cn))
                    {

                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnRef", returnRef, ParameterDirection.Input));

                        cn.Open();
                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                retID = dr.GetLongOrNull("ReturnItemID");
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }

            return retID;
        }
        /// <summary>
        /// Reads the original-history row for a return item from
        /// _tfnOriginalHistoryWithItemHistory, using the configured match routing number. The
        /// result always carries returnitemId; its other fields stay at their defaults when no row
        /// is found or the call fails.
        /// </summary>
        public static OriginalHistoryInfo GetOriginalHistory(SqlOptions o, long returnitemId)
        {
            OriginalHistoryInfo rv = new OriginalHistoryInfo();

            try
            {
                // Raises the command timeout on the caller's options object itself, so the change
                // stays after the call: null or 60 becomes 150, while 300 is left as it is.
                if ((o.CommandTimeout ?? 0) < 150)
                {
                    o.CommandTimeout = 150;
                }

                rv.ReturnItemID = returnitemId;
                string sql = "SELECT BestDepAccountNum, BestDepositDate, BestEndorsingSeqNum, OriginalItemID, " +
                    "OriginalItemAmount, FirstReturnItemID, Original28EndorsingSeqNum, This35EndorsingSeqNum, " +
                    "ThisMatchDepAccountNum, Original26DepAccountNum, FirstReturnMatchDepAccountNum, FirstReturn32DepAccountNum, " +
                    "ThisDepositDate, FirstReturnMatchDepositDate, Original26BusinessDate, " +
                    "FirstReturn32BusinessDate, FirstReturn35BusinessDate " +
                    "FROM _tfnOriginalHistoryWithItemHistory(@MatchRoutingNum, @ReturnItemID) " +
                    "WHERE ReturnItemID = @ReturnItemID";

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(sql, cn))
                    {
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@MatchRoutingNum", X9Settings.MatchRoutingNum, 9, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", returnitemId, ParameterDirection.Input));

                        cn.Open();
                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                rv.BestDepositDate = dr.GetDateTimeOrNull("BestDepositDate");
                                rv.BestDepAccountNum = dr.GetString("BestDepAccountNum");
                                rv.BestEndorsingSeqNum = dr.GetString("BestEndorsingSeqNum");
                                rv.OriginalItemID = dr.GetLongOrNull("OriginalItemID");
                                rv.OriginalItemAmount = dr.GetDecimal("OriginalItemAmount");
                                rv.FirstReturnItemID = dr.GetLongOrNull("FirstReturnItemID");
                                rv.Original28EndorsingSeqNum = dr.GetString("Original28EndorsingSeqNum");
                                rv.This35EndorsingSeqNum = dr.GetString("This35EndorsingSeqNum");
                                rv.ThisMatchDepAccountNum = dr.GetString("ThisMatchDepAccountNum");
                                rv.Original26DepAccountNum = dr.GetString("Original26DepAccountNum");
                                rv.FirstReturnMatchDepAccountNum = dr.GetString("FirstReturnMatchDepAccountNum");
                                rv.FirstReturn32DepAccountNum = dr.GetString("FirstReturn32DepAccountNum");
                                rv.ThisDepositDate = dr.GetDateTimeOrNull("ThisDepositDate");
                                rv.FirstReturnMatchDepositDate = dr.GetDateTimeOrNull("FirstReturnMatchDepositDate");
                                rv.Original26BusinessDate = dr.GetDateTimeOrNull("Original26BusinessDate");
                                rv.FirstReturn32BusinessDate = dr.GetDateTimeOrNull("FirstReturn32BusinessDate");
                                rv.FirstReturn35BusinessDate = dr.GetDateTimeOrNull("FirstReturn35BusinessDate");
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception err)
            {
                // A failure is first logged against the item as an ItemError through DBLogger,
                // then passed to HandleException.
                DBLogger logger = new DBLogger();
                ItemIdentifier iid = new ItemIdentifier(EItemType.ReturnItem, returnitemId);
                logger.LogErrorMessage(err, iid, EAuditType.ItemError, null, "Unable to retrieve original history for the item"); 
                DbCommon.HandleException(err, o);
            }

            return rv;
        }

        /// <summary>
        /// Returns true when the return item either has a non-batch adjustment with AdjStatus 1 or
        /// 2 updated within the last 5 minutes, or sits in category 13.
        /// </summary>
        public static bool IsProcessing(SqlOptions o, ItemIdentifier iid)
        {
            bool result = false;
            try
            {
                // The LEFT OUTER JOIN keeps the item row even with no adjustments, so the category
                // test still applies. DATEDIFF counts minute boundaries: an adjustment updated at
                // 10:00:59 and checked at 10:05:01 counts as 5 and still qualifies.
                string sql = "SELECT A.ReturnItemID FROM _X937_31_ReturnItem R " +
                             "LEFT OUTER JOIN _ItemAdjustment AS A ON R.ReturnItemID = A.ReturnItemID " +
                             "WHERE R.ReturnItemID = @ReturnItemID AND ((((A.AdjStatus = 1 " +
                             " OR A.AdjStatus = 2) AND (DATEDIFF(MINUTE, A.LastUpdated, GETDATE()) <= 5)) AND A.IsBatch=0) OR R.ItemCategoryID = 13 ) ";
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(o.ConnectionString, cn))
                    {
                        cmd.CommandText = sql;
                        cmd.Parameters.AddWithValue("@ReturnItemID", iid.ReturnItemID);
                        cn.Open();
                        using (SqlDataReader reader = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (reader.Read())
                            {
                                // One row is enough; the loop stops after the first read.
                                result = true;
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return result;
        }

        /// <summary>
        /// True only when _fnIsSplit returns true; null or a failure gives false.
        /// </summary>
        public static bool IsSplit(SqlOptions o, ItemIdentifier iid)
        {
            bool? functionResult = false;
            try
            {
                List<SqlParameter> paramList = new List<SqlParameter>();
                paramList.AddRange(SqlParameterEx.GetItemParameters(iid));
                functionResult = DbCommon.ExecuteFunctionAsBool(o, "_fnIsSplit", paramList);
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return (functionResult == true);
        }

        /// <summary>
        /// Lists the users returned by _ItemEx_GetLastUsers for an item with their last access
        /// time. The database, website and service user IDs get display names built from
        /// SystemShortName, for example "&lt;short name&gt; Web" for the website user.
        /// </summary>
        public static List<UserInfo> GetLastUsers(SqlOptions o, ItemIdentifier iid)
        {
            List<UserInfo> retVal = new List<UserInfo>();
            try
            {
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_ItemEx_GetLastUsers", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(iid));

                        cn.Open();
                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                UserInfo userInfo = new UserInfo();
                                userInfo.UserID = dr.GetInt("UserID");
                                userInfo.UserName = dr.GetString("UserName");
                                userInfo.LastAccess = dr.GetDateTimeOrNull("LogDateTime");

                                if (userInfo.UserID == X9Settings.DatabaseUserID)
                                {
                                    userInfo.UserName = X9Settings.SystemShortName + " DB";
                                }
                                if (userInfo.UserID == X9Settings.WebsiteUserID)
                                {
                                    userInfo.UserName = X9Settings.SystemShortName + " Web";
                                }
                                if (userInfo.UserID == X9Settings.ServiceUserID)
                                {
                                    userInfo.UserName = X9Settings.SystemShortName + " System";
                                }

                                retVal.Add(userInfo);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return retVal;
        }

        #region Notes

        /// <summary>
        /// Returns the return item IDs with unposted notes in a file; rows with a null ReturnItemID
        /// are skipped.
        /// </summary>
        public static List<long> GetUnpostedNotesItemIDs(SqlOptions o, long fileID)
        {
            List<long> retVal = new List<long>();
            try
            {
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_ItemEx_GetUnpostedNotes", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@FileID", fileID, ParameterDirection.Input));

                        cn.Open();
                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                long? iid = dr.GetLongOrNull("ReturnItemID");
                                if (iid != null)
                                {
                                    retVal.Add((long)iid);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return retVal;
        }

        #endregion

        #region Delete

        /// <summary>
        /// Runs _ItemEx_DELETE for the item and returns true when the procedure result is above 0;
        /// a null result or a failure gives false.
        /// </summary>
        public static bool Delete(SqlOptions o, ItemIdentifier iid)
        {
            int? functionResult = 0;
            try
            {
                List<SqlParameter> paramList = new List<SqlParameter>();
                paramList.AddRange(SqlParameterEx.GetItemParameters(iid));
                functionResult = DbCommon.ExecuteStoredProc(o, "_ItemEx_DELETE", paramList);
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return (functionResult > 0);
        }
        #endregion

        /// <summary>
        /// Returns one count per item category from _ItemEx_GetOldUnclosedCounts; a null count
        /// becomes 0.
        /// </summary>
        public static List<CategoryCount> GetOldUnclosedAccounts(SqlOptions o)
        {
            List<CategoryCount> retVal = new List<CategoryCount>();
            try
            {
				using (SqlConnection cn = new SqlConnection(o.ConnectionString))
				{
					using (SqlCommand cmd = new SqlCommand("_ItemEx_GetOldUnclosedCounts", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
						
                        cn.Open();
                        using (SqlDataReader dr = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                CategoryCount cc = new CategoryCount();
								cc.ItemCategoryID = dr.GetInt("ItemCategoryID");
								cc.ItemCount = dr.GetInt("ItemCount", 0);
                                retVal.Add(cc);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return retVal;
        }

        #region V3 methods

        /// <summary>
        /// Calls _X937_25_Item_AutoReturn to find a forward item by endorsing sequence number and
        /// the configured endorsing and destination routing numbers and to mark it for return. The
        /// found item ID, the manual return routing number and an error code come back through the
        /// out parameters. Returns true only when exactly one row is affected and the error code is
        /// 0.
        /// </summary>
        public static bool AutoReturn(SqlOptions o, string endorsingSeqNum, ItemUpdateInfo p,
			out ItemIdentifier iid, out string manualRT, out int err)
        {
            bool success = true;
			iid = new ItemIdentifier();			
			// Starts as the caller's value and is replaced by whatever the procedure sends back,
			// null included.
			manualRT = p.ManualReturnRoutingNum;
            err = 0;

            try
            {
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand("_X937_25_Item_AutoReturn", cn))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;

                        cn.Open();
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@EndorsingSeq", endorsingSeqNum, 15, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@EndorsingRT", X9Settings.EndorsingBankRoutingNum, 9, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@DestinationRT", X9Settings.DestinationRoutingNum, 9, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, o.UserID, null), ParameterDirection.Input));
                        // Bound as char(1) here, while UpdateItem binds the same field as varchar
                        // with no size.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsChar("@MarkedForReturnReason", p.MarkedForReturnReason, 1, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@MarkedForReturnCatalystReason", p.MarkedForReturnCatalystReason, 3, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@CheckNum", p.CheckNum, 15, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@IXCheckNum", p.IXCheckNum, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountNum", p.AccountNum, 20, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@IXAccountNum", p.IXAccountNum, ParameterDirection.Input));
                        // Sent as null, because iid was just created, and filled with the matched
                        // item's ID on return.
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemID", iid.ForwardItemID, ParameterDirection.InputOutput));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@ManualReturnRoutingNum", manualRT, 9, ParameterDirection.InputOutput));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Err", err, ParameterDirection.InputOutput));

                        int? numRows = cmd.ExecuteNonQueryWithRetry(o);
                        iid.ForwardItemID = cmd.OutputAsLong("@ItemID");
						manualRT = cmd.OutputAsString("@ManualReturnRoutingNum");
                        int? tmp = cmd.OutputAsInt("@Err");
                        // A null error output counts as 0, so success then depends only on the row
                        // count.
                        err = tmp != null ? (int)tmp : 0;
                        success = (numRows == 1 && err == 0);
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }

            return success;
        }

        public static int AutoPay(SqlOptions o, long itemCategoryID)
        {
            int result = 0;
            try
            {
                string sql = "UPDATE _X937_25_Item SET ItemStatus = @Complete WHERE ItemCategoryID = @ItemCategoryID AND ItemStatus = @Research";
                List<SqlParameter> paramList = new List<SqlParameter>();
                paramList.Add(SqlParameterEx.CreateAsBigInt("@ItemCategoryID", itemCategoryID, ParameterDirection.Input));
                paramList.Add(SqlParameterEx.CreateAsInt("@Complete", 10, ParameterDirection.Input));
                paramList.Add(SqlParameterEx.CreateAsInt("@Research", 12, ParameterDirection.Input));
                result = DbCommon.ExecuteSQL(o, "AutoPay", sql, paramList).GetValueOrDefault(0);
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return result;
        }

        /// <summary>
        /// Reads LastSplitCategoryID from the _ItemEx row of a return item; null when there is no
        /// row, the column is null or the call fails.
        /// </summary>
        public static int? GetLastSplitCategoryID(SqlOptions o, ItemIdentifier iid)
        {
            int? result = null;
            try
            {
                string sql = "SELECT LastSplitCategoryID FROM _ItemEx WHERE ReturnItemID = @ReturnItemID";

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(o.ConnectionString, cn))
                    {
                        cmd.CommandText = sql;
                        cmd.Parameters.AddWithValue("@ReturnItemID", iid.ReturnItemID);
                        cn.Open();
                        using (SqlDataReader reader = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (reader.Read())
                            {
                                result = reader.GetIntOrNull("LastSplitCategoryID");
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return result;
        }

        #endregion

        #region Surrounding items

        /// <summary>
        /// For a forward item, finds the lowest and highest item IDs in its bundle, then the items
        /// whose IDs are one below that first and one above that last, in the same file. For
        /// example a bundle of items 101 to 110 gives 100 and 111 as the neighbours when they exist
        /// in that file. Returns null when the item is not found.
        /// </summary>
        public static SurroundingItems GetSurroundingBundleItems(SqlOptions o, ItemIdentifier iid)
        {
            SurroundingItems result = null;
            try
            {
                StringBuilder maxMin = new StringBuilder();
                maxMin.Append("SELECT I.ItemID, I.BundleID, FirstItemID, LastItemID, PrevI.ItemID AS BeforeBundleItemID, PrevI.ItemAmt AS BeforeBundleItemAmount, \n");
                maxMin.Append("    NextI.ItemID AS AfterBundleItemID, NextI.ItemAmt AS AfterBundleItemAmount \n");
                maxMin.Append("FROM _X937_25_Item I INNER JOIN _X937_20_Bundle B ON B.BundleID = I.BundleID INNER JOIN _X937_10_CashLetter C ON C.CLID = B.CLID \n");
                maxMin.Append("LEFT OUTER JOIN \n");
                // The min and max are computed per bundle, then joined back to the item's bundle.
                maxMin.Append("    (SELECT I.BundleID, MIN(ItemID) AS FirstItemID, MAX(ItemID) AS LastItemID FROM _X937_25_Item I \n");
                maxMin.Append("     INNER JOIN _X937_20_Bundle B ON B.BundleID = I.BundleID INNER JOIN _X937_10_CashLetter C ON C.CLID = B.CLID \n");
                maxMin.Append("     GROUP BY I.BundleID) AS BundleItems ON BundleItems.BundleID = I.BundleID \n");
                maxMin.Append("LEFT OUTER JOIN \n");
                maxMin.Append("    (SELECT ItemID, ItemAmt, FileID FROM _X937_25_Item I \n");
                maxMin.Append("     INNER JOIN _X937_20_Bundle B ON B.BundleID = I.BundleID \n");
                // The neighbour before the bundle is found by ID alone within the same file,
                // whatever bundle it belongs to; the next join does the same for the item after.
                maxMin.Append("     INNER JOIN _X937_10_CashLetter C ON C.CLID = B.CLID) PrevI ON PrevI.ItemID = FirstItemID - 1 AND PrevI.FileID = C.FileID \n");
                maxMin.Append("LEFT OUTER JOIN \n");
                maxMin.Append("    (SELECT ItemID, ItemAmt, FileID FROM _X937_25_Item I \n");
                maxMin.Append("     INNER JOIN _X937_20_Bundle B ON B.BundleID = I.BundleID \n");
                maxMin.Append("     INNER JOIN _X937_10_CashLetter C ON C.CLID = B.CLID) NextI ON NextI.ItemID = LastItemID + 1 AND NextI.FileID = C.FileID \n");
                maxMin.Append("WHERE I.ItemID = @ItemID");

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(o.ConnectionString, cn))
                    {
                        cmd.CommandText = maxMin.ToString();
                        cmd.Parameters.AddWithValue("@ItemID", iid.ForwardItemID);
                        cn.Open();
                        using (SqlDataReader reader = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (reader.Read())
                            {
                                result = new SurroundingItems();
                                result.FirstItemID = reader.GetLongOrNull("FirstItemID");
                                result.LastItemID = reader.GetLongOrNull("LastItemID");
                                result.BeforeBundleItemID = reader.GetLongOrNull("BeforeBundleItemID");
                                result.BeforeBundleItemAmount = reader.GetDecimalOrNull("BeforeBundleItemAmount");
                                result.AfterBundleItemID = reader.GetLongOrNull("AfterBundleItemID");
                                result.AfterBundleItemAmount = reader.GetDecimalOrNull("AfterBundleItemAmount");
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return result;
        }


        /// <summary>
        /// Finds the items whose IDs are one below and one above the given item within the same
        /// bundle, with their amounts. A positive ForwardItemID selects the forward table;
        /// otherwise the return table and ReturnItemID are used. For example item 205 gives 204 and
        /// 206 when both are in its bundle, and null for a missing side.
        /// </summary>
        public static SurroundingItems GetSurroundingItems(SqlOptions o, ItemIdentifier iid)
        {
            SurroundingItems result = null;
            try
            {
                // With neither ID set the method throws before building any SQL, and the handled
                // result is null.
                if (iid.ReturnItemID == null && iid.ForwardItemID == null)
                {
                    throw new Exception("Item information is not set");
                }

                StringBuilder sbItemSurrounds = new StringBuilder();
                if (iid.ForwardItemID > 0)
                {
                    sbItemSurrounds.Append("SELECT I.ItemID, I.ItemAmt, \n");
                    sbItemSurrounds.Append("   PrevI.ItemID AS BeforeItemID,\tPrevI.ItemAmt AS BeforeItemAmount, \n");
                    sbItemSurrounds.Append("   NextI.ItemID AS AfterItemID, NextI.ItemAmt AS AfterItemAmount \n");
                    sbItemSurrounds.Append("FROM _X937_25_Item I \n");
                    sbItemSurrounds.Append("INNER JOIN _X937_20_Bundle B ON B.BundleID = I.BundleID \n");
                    sbItemSurrounds.Append("INNER JOIN _X937_10_CashLetter C ON C.CLID = B.CLID \n");
                    sbItemSurrounds.Append("LEFT OUTER JOIN _X937_25_Item PrevI ON PrevI.ItemID = I.ItemID - 1 AND PrevI.BundleID = I.BundleID \n");
                    sbItemSurrounds.Append("LEFT OUTER JOIN _X937_25_Item NextI ON NextI.ItemID = I.ItemID + 1 AND NextI.BundleID = I.BundleID \n");
                    sbItemSurrounds.Append("WHERE I.ItemID = @ItemID");
                }
                else
                {
                    sbItemSurrounds.Append("SELECT I.ReturnItemID, I.ItemAmt, \n");
                    sbItemSurrounds.Append("   PrevI.ReturnItemID AS BeforeItemID,\tPrevI.ItemAmt AS BeforeItemAmount, \n");
                    sbItemSurrounds.Append("   NextI.ReturnItemID AS AfterItemID, NextI.ItemAmt AS AfterItemAmount \n");
                    sbItemSurrounds.Append("FROM _X937_31_ReturnItem I \n");
                    sbItemSurrounds.Append("INNER JOIN _X937_20_Bundle B ON B.BundleID = I.BundleID \n");
                    sbItemSurrounds.Append("INNER JOIN _X937_10_CashLetter C ON C.CLID = B.CLID \n");
                    sbItemSurrounds.Append("LEFT OUTER JOIN _X937_31_ReturnItem PrevI ON PrevI.ReturnItemID = I.ReturnItemID - 1 AND PrevI.BundleID = I.BundleID \n");
                    sbItemSurrounds.Append("LEFT OUTER JOIN _X937_31_ReturnItem NextI ON NextI.ReturnItemID = I.ReturnItemID + 1 AND NextI.BundleID = I.BundleID \n");
                    sbItemSurrounds.Append("WHERE I.ReturnItemID = @ItemID");
                }

                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cmd = new SqlCommand(o.ConnectionString, cn))
                    {
                        cmd.CommandText = sbItemSurrounds.ToString();
                        // The same test as the query choice above, so the bound ID always matches
                        // the table that was queried.
                        if (iid.ForwardItemID > 0)
                        {
                            cmd.Parameters.AddWithValue("@ItemID", iid.ForwardItemID);
                        }
                        else
                        {
                            cmd.Parameters.AddWithValue("@ItemID", iid.ReturnItemID);
                        }
                        cn.Open();
                        using (SqlDataReader reader = cmd.ExecuteReaderWithRetry(o))
                        {
                            while (reader.Read())
                            {
                                // Only the first row is used; when the item is not found the
                                // result stays null.
                                result = new SurroundingItems();
                                result.BeforeItemID = reader.GetLongOrNull("BeforeItemID");
                                result.BeforeItemAmount = reader.GetDecimalOrNull("BeforeItemAmount");
                                result.AfterItemID = reader.GetLongOrNull("AfterItemID");
                                result.AfterItemAmount = reader.GetDecimalOrNull("AfterItemAmount");
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DbCommon.HandleException(e, o);
            }
            return result;
        }

        #endregion
    }
}
