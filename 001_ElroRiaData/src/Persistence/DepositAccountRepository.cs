/*
 * Reads and writes deposit accounts through stored procedures, and each database call opens and
 * disposes its own SqlDatabaseProvider. Rows from every read go through the private static
 * Get(IDataReader) mapper, which also attaches a customer when the result set carries a non-null
 * CustomerTableId. Save first creates a customer for a new account that has no CustomerId, then
 * writes the account and copies the database-assigned Id back onto the model. SaveDepositAccounts
 * sends item account names in one batch through AddIfNotExists and stamps the returned ids onto
 * the matching items. The GetFormat overloads look an account up and then resolve its
 * IclFormatType through CashLetterFormatRepository.
 */
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using ElroRia.Data.Types;
using MelsaRia.Tools.Extensions;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Database access for deposit account management
    /// </summary>
    public class DepositAccountRepository : BaseRepository
    {
        #region Constants

        private const string GetByNameProcedure = "spDepositAccountGetByName";
        private const string GetProcedure = "spDepositAccountGet";
        private const string SaveProcedure = "spDepositAccountAddOrUpdate";
        private const string AddAccountAndCustomerIfNotExists = "spDepositAccountAddIfNotExist";
        /// <summary>
        /// Name of the table-valued parameter that AddIfNotExists fills with the account list; the
        /// procedure must declare a parameter of this name.
        /// </summary>
        private const string VarcharTableTypeParameterName = "@accountList";
        private const string UpdateDepositAccountFromCheckTypes = "spDepositAccountUpdateFromCheckTypes";
        #endregion
        #region Constructors
        /// <summary>
        /// Construct Deposit Account Repository
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        public DepositAccountRepository(string connectionString) : base(connectionString)
        { }

        /// <summary>
        /// Construct Deposit Account Repository
        /// </summary>
        public DepositAccountRepository()
        { }

        #endregion
        #region Queries

        /// <summary>
        /// Get Deposit Account by name/account
        /// </summary>
        /// <param name="depositAccount">deposit account id</param>
        /// <param name="includeCustomer">indicate whether to populate customer</param>
        public DepositAccount GetByName(string depositAccount, bool includeCustomer)
        {
            DepositAccount da = null;
            using (var db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(GetByNameProcedure, CommandType.StoredProcedure);
                // If CreateCommand leaves Command null, no query runs and the method returns null,
                // the same result as an unknown account.
                if (db.Command != null)
                {
                    // The account name goes out as varchar of size 21, the same size Save uses for
                    // @Account, so both should change together.
                    db.AddParameter(SqlParameterEx.CreateAsVarChar("@Name", depositAccount, 21, ParameterDirection.Input));
                    db.AddParameter(SqlParameterEx.CreateAsBit("@IncludeCustomer", includeCustomer, ParameterDirection.Input));

                    using (var reader = db.Command.ExecuteReader())
                    {
                        // Only the first row is mapped and any further rows are ignored.
                        if (reader.Read())
                        {
                            da = Get(reader);
                        }
                    }
                }
            }

            return da;
        }

        /// <summary>
        /// Save (insert or update) a deposit account record
        /// </summary>
        /// <param name="depositAccount">deposit account model object</param>
        public void Save(DepositAccount depositAccount)
        {
            if (depositAccount == null)
            {
                throw new ArgumentNullException("Deposit account (object) cannot be null. Cannot save account.");
            }

            if (string.IsNullOrWhiteSpace(depositAccount.Account))
            {
                throw new ArgumentNullException("Account number cannot be empty. Cannot save account.");
            }

            //if the deposit account does not already exist, save a new customer
            // and hook the deposit account up to that customer
            if (!depositAccount.Id.HasValue)
            {
                // A customer is created only for a new account (no Id) that also has no
                // CustomerId; an existing account is saved with whatever CustomerId it already
                // holds.
                if (!depositAccount.CustomerId.HasValue)
                {
                    var customerRepo = new CustomerRepository(ConnectionString);
                    if (depositAccount.Customer == null) depositAccount.Customer = new Customer();
                    // The customer identifier is always overwritten with the account number, even
                    // on a customer object the caller supplied.
                    depositAccount.Customer.CustomerIdentifier = depositAccount.Account;
                    // This repository is built with this repository's ConnectionString. The
                    // customer and the account are saved
                    // on separate connections, so a failure in the account save leaves the new
                    // customer in place.
                    customerRepo.Save(depositAccount.Customer);
                    // Copies the id that customerRepo.Save left on the customer into the foreign
                    // key sent as @CustomerId.
                    depositAccount.CustomerId = depositAccount.Customer.Id;
                }
            }

            //save the deposit account
            using (var db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(SaveProcedure, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    // @Id is InputOutput: it is null for a new account and the existing id for an
                    // update, and the procedure's returned value is read back after execution.
                    db.AddParameter(SqlParameterEx.CreateAsBigInt("@Id", depositAccount.Id, ParameterDirection.InputOutput));
                    db.AddParameter(SqlParameterEx.CreateAsBigInt("@CustomerId", depositAccount.CustomerId, ParameterDirection.Input));
                    db.AddParameter(SqlParameterEx.CreateAsVarChar("@Account", depositAccount.Account, 21, ParameterDirection.Input));
                    db.AddParameter("@IclFormatType", DbType.Int32, depositAccount.IclFormatType, ParameterDirection.Input);

                    db.Command.ExecuteNonQuery();
                    IDataParameter idParam = (IDataParameter)db.Command.Parameters["@Id"];
                    // The output value is written back onto the caller's model, so after a
                    // successful insert the same object carries its new Id.
                    depositAccount.Id = (long?)idParam.Value;
                }
            }
        }
        /// <summary>
        /// Sends the whole list as one table-valued parameter and maps every row the procedure
        /// returns, so the result can hold fewer or more entries than the input, depending on what
        /// the procedure returns.
        /// </summary>
        public List<DepositAccount> AddIfNotExists(List<string> accountList)
        {
            var accounts = new VarcharTableType(accountList);
            List<DepositAccount> savedList = new List<DepositAccount>();
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(AddAccountAndCustomerIfNotExists, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    db.AddParameter(VarcharTableTypeParameterName, SqlDbType.Structured, accounts.ValueTable, "VarcharTableType", ParameterDirection.Input);
                    // CloseConnection closes the connection as soon as the reader is disposed,
                    // before the provider itself is disposed.
                    using (IDataReader reader = db.Command.ExecuteReader(CommandBehavior.CloseConnection))
                    {
                        while (reader.Read())
                        {
                            DepositAccount depositAccount = Get(reader);
                            savedList.Add(depositAccount);
                        }
                    }
                }
            }
            return savedList;
        }

        public void SaveDepositAccounts(List<Item> itemList)
        {
            // Null and blank account names are dropped, but duplicates are kept; items "A", "" and
            // "A" give the list ["A", "A"].
            List<string> accounts = itemList.AsEnumerable().Select(
                        x => x.DepositAccount).Where(
                            e => !string.IsNullOrWhiteSpace(e)).ToList();

            // With no usable names the database is never called and no item is changed.
            if (accounts.Count > 0)
            {
                var savedAccounts = AddIfNotExists(accounts);
                if (savedAccounts.Count > 0)
                {
                    // Pairs each returned account with every item whose DepositAccount equals its
                    // Account, using exact string equality; for items A, B, A and returned A(5),
                    // B(7), the items get ids 5, 7 and 5. Items with no match keep their current
                    // DepositAccountId.
                    var accountsWithIds = savedAccounts.Join(itemList.AsEnumerable(), acct => acct.Account, item => item.DepositAccount, (acct, item) => new { Item = item, Account = acct });
                    foreach (var item in accountsWithIds)
                    {
                        item.Item.DepositAccountId = item.Account.Id;
                    }
                }
            }
        }
        /// <summary>
        /// Runs a parameterless procedure for its side effects only; nothing is read back, and
        /// nothing runs if the command cannot be created.
        /// </summary>
        public void UpdateDepositAccountsFromCheckTypes()
        {
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(UpdateDepositAccountFromCheckTypes, CommandType.StoredProcedure);

                if (db.Command != null)
                {
                    db.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Get deposit account object from the db by the id
        /// </summary>
        /// <param name="depositAccountId">deposit account id</param>
        public DepositAccount Get(long depositAccountId)
        {
            DepositAccount da = null;
            using (var db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(GetProcedure, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    db.AddParameter(SqlParameterEx.CreateAsBigInt("@Id", depositAccountId, ParameterDirection.Input));

                    using (var reader = db.Command.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            da = new DepositAccount();
                            da = Get(reader);
                        }
                    }
                }
            }

            return da;
        }

        #endregion

        /// <summary>
        /// Gets the deposit account by the id and returns the cash letter format
        /// stored on it, or null if the account has none
        /// </summary>
        /// <param name="depositAccountid">deposit account id</param>
        public CashLetterFormat GetFormat(long depositAccountid)
        {
            // Any failure, including one from the format lookup, is rethrown wrapped with the
            // original as its inner exception; a missing account or an account without a format
            // returns null instead.
            try
            {
                DepositAccount da = Get(depositAccountid);
                if (da == null || !da.IclFormatType.HasValue) return null;

                CashLetterFormatRepository repo = new CashLetterFormatRepository(ConnectionString);
                // The stored int is cast to IclFormatType without a range check, because a C# enum
                // cast accepts any integer value.
                return repo.Get((IclFormatType)da.IclFormatType.Value);
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to get cashletter format for deposit account", ex);
            }
        }
        public CashLetterFormat GetFormat(string account)
        {
            try
            {
                // The lookup skips the customer join, because only IclFormatType is needed here.
                DepositAccount depositAccount = GetByName(account,false);
                if (depositAccount == null || depositAccount.IclFormatType == null)
                {
                    return null;
                }
                CashLetterFormatRepository repo = new CashLetterFormatRepository(ConnectionString);
                return repo.Get((IclFormatType)depositAccount.IclFormatType);
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to get cashletter format for deposit account", ex);
            }
        }
        #region Model Construction
        /// <summary>
        /// Gets the contents from the DB and populates the class for the instance
        /// </summary>
        /// <param name="reader">returned db reader</param>
        private static DepositAccount Get(IDataReader reader)
        {
            var depositAccount = new DepositAccount();
            // Id and Account are read as required values, while CustomerId and IclFormatType are
            // read as nullable.
            depositAccount.Id = reader.GetLong("Id");
            depositAccount.Account = reader.GetString("Account");
            depositAccount.CustomerId = reader.GetLongOrNull("CustomerId");            
            depositAccount.IclFormatType = reader.GetIntOrNull("IclFormatType");
            // The HasColumn check lets one mapper serve procedures that return customer columns
            // and procedures that do not. The customer is attached only when the column is present
            // and its value is non-null.
            if(reader.HasColumn("CustomerTableId"))
            {
                if(reader.GetLongOrNull("CustomerTableId")!=null)
                {
                    // The customer is built from the same row the account was read from, so its
                    // columns must come back in the same result set.
                    depositAccount.Customer = CustomerRepository.Get(reader, false);
                    // The row's Id column is the account's; the customer's own key is CustomerTableId.
                    depositAccount.Customer.Id = reader.GetLong("CustomerTableId");
                }
            }
            return depositAccount;
        }

        #endregion
    }
}
