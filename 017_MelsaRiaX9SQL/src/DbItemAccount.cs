/*
 * Reads and writes item account rows for an item: AddAccount inserts through a stored procedure,
 * GetItemAccountID finds a row's ID through a scalar function, Get maps the select results onto
 * ItemAccountInfo objects, Update saves the row and then any flagged letter and note, and two
 * DeleteAccount overloads remove rows. Each method opens its own connection and disposes it with
 * using blocks. Update calls GetItemAccountID when the caller has no ID yet. Exceptions go to
 * DbCommon.HandleException; if that returns, the method returns the value it had reached so far.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;

namespace MelsaRia.X9SQL
{
	internal static class DbItemAccount
	{
		/// <summary>
		/// Sends the new row to _ItemAccount_INSERT and returns the ID that ExecuteInsertWithRetry
		/// gives back. The result stays null when an exception is handled, because the assignment
		/// is the last step in the try block.
		/// </summary>
		public static long? AddAccount(SqlOptions o, ItemAccountInfo info)
		{
			long? newItemAccountID = null;
			try
			{
				using (SqlConnection conn = new SqlConnection(o.ConnectionString))
				using (SqlCommand cmd = new SqlCommand("_ItemAccount_INSERT", conn))
				{
					cmd.CommandType = CommandType.StoredProcedure;
					conn.Open();
					// The caller's UserID is passed through DbUser.GetUserID before it is sent,
					// rather than being sent as it is.
					cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, info.UserID), ParameterDirection.Input));
					cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(info.ItemIdentifier));
					cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@Reservation", (int)info.Reservation));
					// A null AccountNum leaves the parameter out entirely rather than sending a
					// null value. A present one is trimmed, so " 1234 " is stored as "1234".
					if (info.AccountNum != null)
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountNum", info.AccountNum.Trim(), 20, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountType", info.AccountType, 3, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountSubType", info.AccountSubType, 3, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@DebitAmount", info.DebitAmount, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@CreditAmount", info.CreditAmount, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@FeeAmount", info.FeeAmount, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsSmallDateTime("@DueDate", info.DueDate, ParameterDirection.Input));
					cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@ManualHoldFound", info.ManualHoldFound, ParameterDirection.Input));
					// Each status goes out only when both nested checks pass. A null status and an
					// UNKNOWN status both leave the parameter out; any other value is sent as the
					// enum's integer in a smallint. The same rule is used for TargetCloseStatus
					// and ChargedOffStatus.
					if (info.SplitCloseStatus != null)
					if (info.SplitCloseStatus != ECloseStatus.UNKNOWN)
					{
						cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@SplitCloseStatus", (int)info.SplitCloseStatus.Value));
					}
					if (info.TargetCloseStatus != null)
					if (info.TargetCloseStatus != ECloseStatus.UNKNOWN)
					{
						cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@TargetCloseStatus", (int)info.TargetCloseStatus.Value));
					}
					if (info.ChargedOffStatus != null)
					if (info.ChargedOffStatus != EChargedOffStatus.Unknown)
					{
						cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@ChargedOffStatus", (int)info.ChargedOffStatus.Value));
					}
					newItemAccountID = cmd.ExecuteInsertWithRetry(o);
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}
			return newItemAccountID;
		}

		/// <summary>
		/// Builds the item parameters plus the account number and type, and always passes an empty
		/// string as the subtype. The function's result is returned as a nullable long. There is no
		/// try block here, so a failure reaches the caller; inside Update it lands in Update's own
		/// catch.
		/// </summary>
		public static long? GetItemAccountID(SqlOptions o, ItemIdentifier iid, string account, string type)
		{
			List<SqlParameter> paramsList = new List<SqlParameter>();
			paramsList.AddRange(SqlParameterEx.GetItemParameters(iid));
			paramsList.Add(SqlParameterEx.CreateAsVarChar("@AccountNum", account, 20, ParameterDirection.Input));
			paramsList.Add(SqlParameterEx.CreateAsVarChar("@AccountType", type, 3, ParameterDirection.Input));
			paramsList.Add(SqlParameterEx.CreateAsVarChar("@AccountSubType", "", 3, ParameterDirection.Input));
			return DbCommon.ExecuteFunctionAsLong(o, "_fnGetItemAccountID", paramsList);
		}

		/// <summary>
		/// Gets the item accounts.
		/// </summary>
		/// <param name="o">The o.</param>
		/// <param name="iid">The iid.</param>
		public static List<ItemAccountInfo> Get(SqlOptions o, ItemIdentifier iid, List<MelsaRia.X9SQL.Query.EItemDetailField> fields)
		{
			List<ItemAccountInfo> list = new List<ItemAccountInfo>();
			try
			{
				// A missing item ID is raised inside the try block, so it goes to HandleException
				// and an empty list is returned.
				if (iid.ID == null)
					throw new Exception("Item identifier not set");
				string userName = DbUser.CurrentUserName;
				using (SqlConnection conn = new SqlConnection(o.ConnectionString))
				using (SqlCommand cmd = new SqlCommand("_ItemAccount_SELECT", conn))
				{
					cmd.CommandType = CommandType.StoredProcedure;
					cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(iid));
					conn.Open();
					// Each row read becomes one ItemAccountInfo added in result order, so zero
					// rows give an empty list, not null.
					using (SqlDataReader rdr = cmd.ExecuteReaderWithRetry(o))
					{
						while (rdr.Read())
						{
							ItemAccountInfo o2 = new ItemAccountInfo();
							o2.AccountNum = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "AccountNum");
							o2.AccountType = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "AccountType");
							o2.AccountSubType = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "AccountSubType");
							o2.ProductCode = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "ProductCode");
							o2.AccessNumber = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "AccessNumber");
							o2.UserID = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetInt(rdr, "UserID");
							o2.ItemCategoryID = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetInt(rdr, "ItemCategoryID");
							o2.ItemAccountID = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetLongOrNull(rdr, "ItemAccountID");
							// The stored integers are cast straight to the enums. No check is made
							// that the number matches a defined member.
							o2.SplitCloseStatus = (ECloseStatus)MelsaRia.Internal.Extensions.SqlDataReaderEx.GetInt(rdr, "SplitCloseStatus");
							o2.TargetCloseStatus = (ECloseStatus)MelsaRia.Internal.Extensions.SqlDataReaderEx.GetInt(rdr, "TargetCloseStatus");
							o2.ChargedOffStatus = (EChargedOffStatus)MelsaRia.Internal.Extensions.SqlDataReaderEx.GetInt(rdr, "ChargedOffStatus");
							// Unlike the other status columns, the OverdrawnStatus read passes -1
							// as an extra argument to GetInt.
							o2.OverdrawnStatus = (EOverdrawnStatus)MelsaRia.Internal.Extensions.SqlDataReaderEx.GetInt(rdr, "OverdrawnStatus", -1);
							o2.DebitAmount = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetDecimal(rdr, "DebitAmount");
							o2.CreditAmount = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetDecimal(rdr, "CreditAmount");
							o2.FeeAmount = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetDecimal(rdr, "FeeAmount");
							o2.AvailableBalance = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetDecimal(rdr, "AvailableBalance");
							o2.ClosingBalance = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetDecimal(rdr, "ClosingBalance");
							o2.IsPrimary = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetBoolean(rdr, "IsPrimary");
							o2.IsCreditOnly = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetBoolean(rdr, "IsCreditOnly");
							o2.IsPosted = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetBoolean(rdr, "IsPosted");
							o2.DueDate = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetDateTimeOrNull(rdr, "DueDate");
							o2.ManualHoldFound = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetBoolean(rdr, "ManualHoldFound");
							// A null fields list reads every optional column. A non-null list
							// reads only the groups it names. For example, a list holding only
							// AccountBankName fills BankName and leaves FullName and all eight
							// address fields unset.
							if (fields == null || fields.Contains(MelsaRia.X9SQL.Query.EItemDetailField.AccountFullName))
								o2.FullName = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "FullName");
							if (fields == null || fields.Contains(MelsaRia.X9SQL.Query.EItemDetailField.AccountBankName))
								o2.BankName = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "BankName");
							if (fields == null || fields.Contains(MelsaRia.X9SQL.Query.EItemDetailField.AccountAddressInfo))
							{
								o2.Address1 = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "Address1");
								o2.Address2 = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "Address2");
								o2.Address3 = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "Address3");
								o2.Address4 = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "Address4");
								o2.City = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "City");
								o2.StateProvince = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "StateProvince");
								o2.PostalCode = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "PostalCode");
								o2.CountryCode = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetString(rdr, "CountryCode");
							}
							o2.LastUpdated = MelsaRia.Internal.Extensions.SqlDataReaderEx.GetDateTime(rdr, "LastUpdated");
							list.Add(o2);
						}
					}
				}
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}
			// If an exception is handled partway through the reader loop, the rows already added
			// are still returned.
			return list;
		}

		/// <summary>
		/// Saves the account row and then any pending letter and note changes. The result is false
		/// if any step that ran failed. When only the letter or the note is flagged, the account row is
		/// not touched.
		/// </summary>
		public static bool Update(SqlOptions o, ItemAccountInfo info)
		{
			// b starts true, so a call with none of the three update flags set returns true
			// without touching the database.
			bool b = true;
			try
			{
				// The ID is looked up only when it is missing and both AccountType and AccountNum
				// are present. The value found is written back onto info, so later calls on the
				// same object skip the lookup.
				if (info.ItemAccountID == null)
				if (info.AccountType != null)
				if (info.AccountNum != null)
				{
					info.ItemAccountID = DbItemAccount.GetItemAccountID(o, info.ItemIdentifier, info.AccountNum, info.AccountType);
				}
				if (info.ItemAccountID == null)
					throw new Exception("ItemAccountID is required");
				// Both flags are copied before any database work, so the letter and note steps act
				// on the values the caller set.
				bool letterUpdated = info.LetterUpdated;
				bool noteUpdated = info.NoteUpdated;
				// The _ItemAccount_UPDATE call is made only when AccountUpdated is set. Otherwise
				// b stays true and only the letter and note steps can change it.
				if (info.AccountUpdated)
				{
					using (SqlConnection conn = new SqlConnection(o.ConnectionString))
					using (SqlCommand cmd = new SqlCommand("_ItemAccount_UPDATE", conn))
					{
						cmd.CommandType = CommandType.StoredProcedure;
						conn.Open();
						cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(info.ItemIdentifier));
						cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ItemAccountID", info.ItemAccountID, ParameterDirection.Input));
						// The waiting category comes from the global routing settings, not from
						// info.
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@WaitingItemCategoryID", X9Settings.RoutingRules.WaitingItemCategoryID, ParameterDirection.Input));
						// ReversePosting == true forces @IsPosted to false and adds
						// @ReversePosting. For example, IsPosted true with ReversePosting true
						// sends IsPosted = 0. A false or null ReversePosting sends IsPosted as it
						// stands and leaves @ReversePosting out.
						bool? postedFlag = info.IsPosted;
						if (info.ReversePosting == true)
						{
							postedFlag = false;
							cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@ReversePosting", info.ReversePosting, ParameterDirection.Input));
						}
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, info.UserID), ParameterDirection.Input));
						if (info.AccountNum != null)
							cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountNum", info.AccountNum.Trim(), 20, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsPosted", postedFlag, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@AutoComplete", info.AutoComplete, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemCategoryID", info.ItemCategoryID, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@Reservation", (int)info.Reservation, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@DebitAmount", info.DebitAmount, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@CreditAmount", info.CreditAmount, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@FeeAmount", info.FeeAmount, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountType", info.AccountType, 3, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccountSubType", info.AccountSubType, 3, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@AccessNumber", info.AccessNumber, 20, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@AvailableBalance", info.AvailableBalance, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsMoney("@ClosingBalance", info.ClosingBalance, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@ProductCode", info.ProductCode, 20, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@IsCreditOnly", info.IsCreditOnly, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@FullName", info.FullName, 40, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Address1", info.Address1, 40, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Address2", info.Address2, 40, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Address3", info.Address3, 40, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Address4", info.Address4, 40, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@City", info.City, 40, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@StateProvince", info.StateProvince, 20, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@PostalCode", info.PostalCode, 12, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@CountryCode", info.CountryCode, 20, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@BankName", info.BankName, 50, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsSmallDateTime("@DueDate", info.DueDate, ParameterDirection.Input));
						cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@ManualHoldFound", info.ManualHoldFound, ParameterDirection.Input));
						// OverdrawnStatus is sent whenever it is non-null, with no UNKNOWN filter.
						// The three close and charge-off statuses below are filtered the same way
						// as in AddAccount.
						if (info.OverdrawnStatus != null)
							cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@OverdrawnStatus", (int)info.OverdrawnStatus.Value, ParameterDirection.Input));
						if (info.SplitCloseStatus != null)
						if (info.SplitCloseStatus != ECloseStatus.UNKNOWN)
						{
							cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@SplitCloseStatus", (int)info.SplitCloseStatus.Value));
						}
						if (info.TargetCloseStatus != null)
						if (info.TargetCloseStatus != ECloseStatus.UNKNOWN)
						{
							cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@TargetCloseStatus", (int)info.TargetCloseStatus.Value));
						}
						if (info.ChargedOffStatus != null)
						if (info.ChargedOffStatus != EChargedOffStatus.Unknown)
						{
							cmd.Parameters.Add(SqlParameterEx.CreateAsSmallInt("@ChargedOffStatus", (int)info.ChargedOffStatus.Value));
						}
						int rowsAffected = cmd.ExecuteNonQueryWithRetry(o);
						// Any count of one or more affected rows counts as success. Zero rows sets
						// b to false.
						b = (rowsAffected >= 1);
					}
				}
				// The letter and note steps run only for a positive ID. Each one is combined with b,
				// so any failed step leaves the result false. The flag
				// is cleared only after its update call returns.
				if (letterUpdated)
				if (info.ItemAccountID > 0)
				{
					// The update call is written before && b, so short-circuiting never skips it.
					// The note update runs even after an earlier step failed.
					b = DbAccountLetter.Update(o, info.UpdateLetterInfo) && b;
					info.LetterUpdated = false;
				}
				if (noteUpdated)
				if (info.ItemAccountID > 0)
				{
					b = DbAccountNote.Update(o, info.UpdateNoteInfo) && b;
					info.NoteUpdated = false;
				}
			}
			catch (Exception x)
			{
				// After a handled exception, the method returns b as it stood when the exception
				// was thrown.
				DbCommon.HandleException(x, o);
			}
			return b;
		}

		/// <summary>
		/// Deletes through _ItemAccount_DELETE and reports whether any row was removed. The user ID
		/// comes from the options object, not from an account record.
		/// </summary>
		public static bool DeleteAccount(SqlOptions o, ItemIdentifier iid)
		{
			// rowsAffected is nullable because ExecuteStoredProc returns int?. Its starting value
			// of 0 is what a handled exception leaves behind.
			int? rowsAffected = 0;
			try
			{
				List<SqlParameter> paramsList = new List<SqlParameter>();
				paramsList.AddRange(SqlParameterEx.GetItemParameters(iid));
				paramsList.Add(SqlParameterEx.CreateAsInt("@UserID", DbUser.GetUserID(o, o.UserID), ParameterDirection.Input));
				rowsAffected = DbCommon.ExecuteStoredProc(o, "_ItemAccount_DELETE", paramsList);
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}
			// The lifted comparison is false for both null and 0, so either one returns false. A
			// count of 2 returns true.
			if (!(rowsAffected > 0))
			{
				return false;
			}
			return true;
		}

		public static bool DeleteAccount(SqlOptions o, ItemIdentifier iid, long itemAccountID)
		{
			bool b = false;
			try
			{
				string sql = @"DELETE FROM _ItemAccount WHERE ItemAccountID=@ItemAccountID AND SplitCloseStatus = 0 AND (ItemID = @ItemID or ReturnItemID = @ReturnItemID or CreditItemID=@CreditItemID)";
				List<SqlParameter> paramsList = new List<SqlParameter>();
				paramsList.AddRange(SqlParameterEx.GetItemParameters(iid));
				paramsList.Add(SqlParameterEx.CreateAsBigInt("@ItemAccountID", itemAccountID, ParameterDirection.Input));
				int? rowsAffected = DbCommon.ExecuteSQL(o, "DeleteAccount", sql, paramsList);
				// Success means exactly one deleted row. A row that does not exist and a row whose
				// SplitCloseStatus is not 0 both give 0 rows and return false.
				b = rowsAffected == 1;
			}
			catch (Exception x)
			{
				DbCommon.HandleException(x, o);
			}
			return b;
		}
	}
}
