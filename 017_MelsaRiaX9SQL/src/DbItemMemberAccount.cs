/*
 * Stores and reads the account records tied to one item through three stored procedures, and picks
 * an account type when a record lacks one. ItemMemberAccountInfo carries the item identifier plus
 * account number, type and sub-type. DbItemMemberAccount.Add checks a record and inserts it, Get
 * rebuilds every row for an identifier, and DeleteAll removes the rows for an identifier. Each
 * call opens its own connection and hands exceptions to DbCommon.HandleException, so if that call
 * does not rethrow, callers see false or an empty list.
 */
using MelsaRia.Internal.Extensions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace MelsaRia.X9SQL
{
    /// <summary>The _ItemMemberAccount table holds account numbers found in the Ecc / MICR inside the image.
    /// Typically, this information is created after the _OPENIMAGES command</summary>
    public class ItemMemberAccountInfo
    {
        public ItemIdentifier ItemIdentifier { get; set; }
        public string AccountNum { get; set; }
        public string AccountType { get; set; }

        /// <summary>New field to hold the account sub-type (account owner type such as Personal, Business)</summary>
        public string AccountSubType { get; set; }

        public ItemMemberAccountInfo()
        {
            // Creating the identifier here lets Add test ItemIdentifier.IsSet on a default-built
            // record without first meeting a null.
            this.ItemIdentifier = new ItemIdentifier();
        }

        /// <summary>
        /// Returns AccountType when it holds non-whitespace text. Otherwise it looks up a business
        /// unit by id and returns that unit's account type, using
        /// RoutingRules.SavingsAndCheckingItemCategoryID when no id is passed. For example, "  "
        /// falls through to the lookup, while "S" is returned unchanged.
        /// </summary>
        public string GetAccountTypeWithFallback(int? fallbackBusinessUnitAccountTypeId = null)
        {
            if (string.IsNullOrWhiteSpace(AccountType) == false)
                return AccountType;

            if (!fallbackBusinessUnitAccountTypeId.HasValue)
                fallbackBusinessUnitAccountTypeId = X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID;

            return X9Settings.GetBusinessUnit(fallbackBusinessUnitAccountTypeId.Value).AccountType;
        }

    }

    internal static class DbItemMemberAccount
    {
        public static bool Add(SqlOptions o, ItemMemberAccountInfo info)
        {
            // Starts false, so a validation failure or exception that HandleException does not
            // rethrow reports failure.
            bool bAdded = false;
            try
            {
                // Both checks throw into the catch below, so a missing account number or an unset
                // item id reaches HandleException and Add returns false unless that call rethrows.
                if (string.IsNullOrEmpty(info.AccountNum))
                    throw new Exception("Account number not set for adding item member account");

                if (info.ItemIdentifier.IsSet == false)
                    throw new Exception("Item id is not set for adding item member account");

                using (var con = new SqlConnection(o.ConnectionString))
                using (var cmd = new SqlCommand("_ItemMemberAccount_INSERT", con))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    con.Open();

                    // The account number is sent as varchar of size 20, and the type and sub-type
                    // as size 3 each.
                    cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(info.ItemIdentifier));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountNum", info.AccountNum, 20, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountType", info.AccountType, 3, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountSubType", info.AccountSubType, 3, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.IDParamAsInt());
                    cmd.Parameters.Add(SqlParameterEx.ErrParam());

                    // Success means exactly one affected row. Zero rows, or more than one, reports
                    // false.
                    bAdded = SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o) == 1;
                }

            }
            catch (Exception exc)
            {
                DbCommon.HandleException(exc, o);
            }
            return bAdded;
        }

        /// <summary>
        /// Builds one record per row returned by the select procedure. Every record shares the same
        /// iid instance that was passed in, so changing one entry's identifier changes them all.
        /// The list is empty when no rows match or when an exception is handled without a rethrow.
        /// </summary>
        public static List<ItemMemberAccountInfo> Get(SqlOptions o, ItemIdentifier iid)
        {
            var list = new List<ItemMemberAccountInfo>();
            try
            {
                var currentUserName = DbUser.CurrentUserName;
                using (var con = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand("_ItemMemberAccount_SELECT", con))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(iid));

                        con.Open();
                        using (var dr = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                        {
                            while (dr.Read())
                            {
                                var memberAccount = new ItemMemberAccountInfo();
                                memberAccount.AccountNum = dr.GetString("AccountNum");
                                memberAccount.AccountType = dr.GetString("AccountType");
                                memberAccount.AccountSubType = dr.GetString("AccountSubType");
                                memberAccount.ItemIdentifier = iid;
                                list.Add(memberAccount);
                            }
                        }//end using(SqlCommand)
                    }//using(SqlCommand..
                }//using(SqlConnection.. 
            }
            catch (Exception exc)
            {
                DbCommon.HandleException(exc, o);
            }
            return list;
        }

        /// <summary>
        /// Sends only the item parameters to the delete procedure. Nothing is returned, so callers
        /// cannot tell how many rows went or whether an error was handled.
        /// </summary>
        public static void DeleteAll(SqlOptions o, ItemIdentifier iid)
        {
            try
            {
                var Params = new List<SqlParameter>();
                Params.AddRange(SqlParameterEx.GetItemParameters(iid));
                DbCommon.ExecuteStoredProc(o, "_ItemMemberAccount_DELETE", Params);
            }
            catch (Exception exc)
            {
                DbCommon.HandleException(exc, o);
            }
        }
    }
}
