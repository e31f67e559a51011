/*
 * Reads, saves and deletes user records through stored procedures. Each public method opens its
 * own SqlDatabaseProvider in a using block, creates a stored-procedure command, adds parameters
 * and runs it. If no command is created, the method quietly returns null, an empty list or zero.
 * Every read path maps rows through the private Get(IDataReader). Save copies the database Id back
 * into the user from an InputOutput parameter, and Add relies on this to return a user that
 * carries its new Id.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using ElroRia.Data.Types;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Persistence {
  public class UserRepository : BaseRepository {
    /// <summary>
    /// These names must match the stored procedures in the database; each one is used by exactly
    /// one method below.
    /// </summary>
    private const string GetByNameProcedure = "spUserGetByName";
    private const string GetAllProcedure = "spUserGet";
    private const string SaveProcedure = "spUserAddOrUpdate";
    private const string GetByIdProcedure = "spUserGetById";
    private const string DeleteProcedure = "spUserDelete";

    #region Constructors

    public UserRepository(string connectionString) : base(connectionString) {
    }

    public UserRepository() : base() {
    }

    #endregion
    #region Public Methods

    #region Get

    /// <summary>
    /// Throws when the name is blank. Returns null when the procedure yields no row, and maps only
    /// the first row if it yields several.
    /// </summary>
    public User GetByName(string userName, bool updateLoginDate) {
      if (string.IsNullOrWhiteSpace(userName)) {
        throw new Exception("Windows authentication user name must be specified.");
      }

      User result = null;

      using (var provider = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient")) {
        provider.CreateCommand(GetByNameProcedure, CommandType.StoredProcedure);
        if (provider.Command != null) {
          provider.AddParameter("@name", DbType.String, userName, ParameterDirection.Input);
          provider.AddParameter("@updateLoginDate", DbType.Boolean, updateLoginDate, ParameterDirection.Input);
          using (var reader = provider.Command.ExecuteReader()) {
            if (reader.Read()) {
              result = Get(reader);
            }
          }
        }
      }

      return result;
    }

    /// <summary>
    /// Takes no argument check; an Id with no matching row gives null.
    /// </summary>
    public User GetById(int userId, bool updateLoginDate) {
      User result = null;

      using (var provider = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient")) {
        provider.CreateCommand(GetByIdProcedure, CommandType.StoredProcedure);
        if (provider.Command != null) {
          provider.AddParameter("@Id", DbType.Int32, userId, ParameterDirection.Input);
          provider.AddParameter("@updateLoginDate", DbType.Boolean, updateLoginDate, ParameterDirection.Input);

          using (var reader = provider.Command.ExecuteReader()) {
            if (reader.Read()) {
              result = Get(reader);
            }
          }
        }
      }

      return result;
    }

    #endregion
    #region Save

    /// <summary>
    /// Inserts or updates a user object in the database.
    /// </summary>
    /// <param name="user">The user object to save.</param>
    /// <param name="forceNullSectionId">If true, this will cause the parameter @SectionId to be set to NULL in the database.</param>
    public void Save(User user, bool forceNullSectionId = false) {
      // Rejects a null user and any user whose IsValid() fails, putting ErrorMessage into the
      // exception text.
      if (user == null) {
        throw new Exception(
            "The user info must be specified (cannot be null). Cannot save user info to the database.");
      }

      if (!user.IsValid()) {
        throw new Exception(string.Format(
            "Cannot save user info to the database because it is invalid. Error: {0}.", user.ErrorMessage));
      }

      using (var provider = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
      {
        provider.CreateCommand(SaveProcedure, CommandType.StoredProcedure);
        if (provider.Command != null) {
          // InputOutput lets the procedure return the assigned Id, which is read back after
          // execution.
          provider.AddParameter("@Id", DbType.Int32, user.Id, ParameterDirection.InputOutput); //Set output value later

          provider.AddParameter("@Name", DbType.String, user.Name, ParameterDirection.Input);

          // InstanceId and the two dates are sent only when they are set, meaning a positive Id or
          // a date later than EarliestDate; otherwise the parameter is not added at all, and the
          // procedure must cope with its absence.
          if (user.InstanceId > 0) {
            provider.AddParameter("@InstanceId", DbType.Int32, user.InstanceId, ParameterDirection.Input);
          }

          if (user.DateCreated > DateTimeEx.EarliestDate()) {
            provider.AddParameter("@DateCreated", DbType.DateTime, user.DateCreated, ParameterDirection.Input);
          }
          if (user.DateLastLogin > DateTimeEx.EarliestDate()) {
            provider.AddParameter("@DateLastLogin", DbType.DateTime, user.DateLastLogin, ParameterDirection.Input);
          }

          provider.AddParameter("@ScannerAddress", DbType.String, user.ScannerAddress, ParameterDirection.Input);

          provider.AddParameter("@AllowAccess", DbType.Boolean, user.AllowAccess, ParameterDirection.Input);
          provider.AddParameter("@IsStandard", DbType.Boolean, user.IsStandard, ParameterDirection.Input);
          provider.AddParameter("@IsSupervisor", DbType.Boolean, user.IsSupervisor, ParameterDirection.Input);
          provider.AddParameter("@IsAdmin", DbType.Boolean, user.IsAdmin, ParameterDirection.Input);
          provider.AddParameter("@IsReadOnly", DbType.Boolean, user.IsReadOnly, ParameterDirection.Input);
          provider.AddParameter("@IsBatchApprover", DbType.Boolean, user.IsBatchApprover, ParameterDirection.Input);

          provider.AddParameter("@BrowseBatchFilters", DbType.String, user.BrowseBatchFilters, ParameterDirection.Input);
          provider.AddParameter("@AdditionalGroups", DbType.String, user.AdditionalGroups, ParameterDirection.Input);

          // ForceNullSectionId is always sent, but SectionId is added only when it is positive.
          provider.AddParameter("@ForceNullSectionId", DbType.Boolean, forceNullSectionId, ParameterDirection.Input);
          if (user.SectionId > 0) {
            provider.AddParameter("@SectionId", DbType.Int64, user.SectionId, ParameterDirection.Input);
          }

          // Null nullable values are left out instead of being sent as DBNull.
          if (user.CashLetterFormatId != null) {
            provider.AddParameter("@CashLetterFormatId", DbType.Int32, user.CashLetterFormatId, ParameterDirection.Input);
          }
          if (user.SectionAccess != null) {
            provider.AddParameter("@SectionAccess", DbType.Int32, user.SectionAccess, ParameterDirection.Input);
          }

          provider.Command.ExecuteNonQuery();

          var idParam = (IDataParameter)provider.Command.Parameters["@Id"];
          // The unboxing cast requires the procedure to leave an integer in @Id; a DBNull value
          // would throw.
          user.Id = (int)idParam.Value;
        }
      }
    }

    /// <summary>
    /// Creates and saves a new user with a name and instance configuration set by the caller.
    /// </summary>
    /// <param name="userName">The name of the user.</param>
    /// <param name="instanceConfigId">The ID of an existing instance configuration to be used for the user settings.</param>
    /// <returns></returns>
    public User Add(string userName, int instanceConfigId, int? cashLetterFormatId = null, int? sectionId = null) {
      // Both checks throw ArgumentNullException, the second for any instance config id of 0 or
      // less.
      if (string.IsNullOrWhiteSpace(userName)) {
        throw new ArgumentNullException(
              "The user name must be specified; cannot save user info to the database.");
      }

      if (instanceConfigId <= 0) {
        throw new ArgumentNullException(string.Format(
                       "The configuration settings for the user {0} must be specified; cannot add user to the database.",
                       userName));
      }

      var date = DateTime.Now;
      // Id -1 is replaced through Save's @Id output, AllowAccess starts false, and both dates get
      // the same timestamp. Worked case: sectionId null makes null > 0 false, so
      // forceNullSectionId is true; sectionId 7 makes it false.
      var user = new User { Id = -1, InstanceId = instanceConfigId, SectionId = sectionId, Name = userName, AllowAccess = false, DateCreated = date, DateLastLogin = date, CashLetterFormatId = cashLetterFormatId };
      // Passes true for forceNullSectionId only when no positive section id is given.
      Save(user, !(sectionId > 0));
      return user;
    }

    #endregion
    #region Get

    /// <summary>
    /// Returns every row mapped to a User; the list is empty when there are no rows or no command
    /// was created.
    /// </summary>
    public List<User> Get() {
      var result = new List<User>();

      using (var provider = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient")) {
        provider.CreateCommand(GetAllProcedure, CommandType.StoredProcedure);
        if (provider.Command != null) {
          using (var reader = provider.Command.ExecuteReader()) {
            while (reader.Read()) {
              result.Add(Get(reader));
            }
          }
        }
      }

      return result;
    }

    #endregion
    #region Delete

    /// <summary>
    /// Deletes a user object from the database.
    /// </summary>
    /// <param name="id">The ID of the user to delete.</param>
    /// <param name="userId">The ID of the deleting user.</param>
    /// <returns>The number of users deleted, which should be either 1 (success) or 0 (cannot delete user account
    /// with batches). </returns>
    public int Delete(long id, int userId) {
      // Stays 0 if no command was created; the initial value sent with the Output parameter is not
      // used as input.
      int numUsersDeleted = 0;

      using (var provider = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
      {
        provider.CreateCommand(DeleteProcedure, CommandType.StoredProcedure);
        if (provider.Command != null) {
          provider.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);
          provider.AddParameter("@userId", DbType.Int32, userId, ParameterDirection.Input);
          provider.AddParameter("@usersDeleted", DbType.Int32, numUsersDeleted, ParameterDirection.Output);

          provider.Command.ExecuteNonQuery();

          var param = (IDataParameter)provider.Command.Parameters["@usersDeleted"];
          // Requires the procedure to set @usersDeleted to an integer; a DBNull value would make
          // the cast throw.
          numUsersDeleted = (int)param.Value;
        }
      }

      return numUsersDeleted;
    }

    #endregion

    /// <summary>
    /// Returns a list of local users with a specific instance configuration ID.
    /// </summary>
    /// <param name="instanceId">ID of the instance configuration set to search for within all defined users,
    /// which are returned in the result.</param>
    /// <returns></returns>
    public List<User> GetUsersWithInstanceConfigEqualTo(int instanceId) {
      // Loads every user and filters in memory, so each call reads the whole user list from the
      // database.
      return Get().FindAll(i => { return i.InstanceId.Equals(instanceId); });
    }

    #endregion

    #region Private Methods

    /// <summary>
    /// Each column is assigned only when it is not DBNull, so null columns leave the User defaults
    /// in place. GetOrdinal fails for a column missing from the result set, so every procedure read
    /// through this mapper must return all of these columns.
    /// </summary>
    private static User Get(IDataReader reader) {
      var user = new User();

      if (!reader.IsDBNull(reader.GetOrdinal("Id"))) {
        user.Id = Convert.ToInt32(reader["Id"]);
      }
      if (!reader.IsDBNull(reader.GetOrdinal("Name"))) {
        user.Name = reader["Name"].ToString();
      }
      if (!reader.IsDBNull(reader.GetOrdinal("InstanceId"))) {
        user.InstanceId = Convert.ToInt32(reader["InstanceId"]);
      }

      if (!reader.IsDBNull(reader.GetOrdinal("DateCreated"))) {
        user.DateCreated = Convert.ToDateTime(reader["DateCreated"]);
      }
      if (!reader.IsDBNull(reader.GetOrdinal("DateLastLogin"))) {
        user.DateLastLogin = Convert.ToDateTime(reader["DateLastLogin"]);
      }

      if (!reader.IsDBNull(reader.GetOrdinal("ScannerAddress"))) {
        user.ScannerAddress = reader["ScannerAddress"].ToString();
      }

      if (!reader.IsDBNull(reader.GetOrdinal("AllowAccess"))) {
        user.AllowAccess = Convert.ToBoolean(reader["AllowAccess"]);
      }
      if (!reader.IsDBNull(reader.GetOrdinal("IsStandard"))) {
        user.IsStandard = Convert.ToBoolean(reader["IsStandard"]);
      }
      if (!reader.IsDBNull(reader.GetOrdinal("IsSupervisor"))) {
        user.IsSupervisor = Convert.ToBoolean(reader["IsSupervisor"]);
      }
      if (!reader.IsDBNull(reader.GetOrdinal("IsAdmin"))) {
        user.IsAdmin = Convert.ToBoolean(reader["IsAdmin"]);
      }
      if (!reader.IsDBNull(reader.GetOrdinal("IsReadOnly"))) {
        user.IsReadOnly = Convert.ToBoolean(reader["IsReadOnly"]);
      }
      if (!reader.IsDBNull(reader.GetOrdinal("IsBatchApprover"))) {
        user.IsBatchApprover = Convert.ToBoolean(reader["IsBatchApprover"]);
      }


      if (!reader.IsDBNull(reader.GetOrdinal("CashLetterFormatId"))) {
        user.CashLetterFormatId = Convert.ToInt32(reader["CashLetterFormatId"]);
      }

      if (!reader.IsDBNull(reader.GetOrdinal("SectionId"))) {
        user.SectionId = Convert.ToInt64(reader["SectionId"]);
      }
      if (!reader.IsDBNull(reader.GetOrdinal("SectionAccess"))) {
        // Any integer is accepted by the enum cast, even one that matches no defined SectionAccess
        // member.
        user.SectionAccess = (SectionAccess)Convert.ToInt32(reader["SectionAccess"]);
      }

      if (!reader.IsDBNull(reader.GetOrdinal("BatchFilters"))) {
        user.BatchFilters = reader["BatchFilters"].ToString();
      }
      if (!reader.IsDBNull(reader.GetOrdinal("BrowseBatchFilters"))) {
        user.BrowseBatchFilters = reader["BrowseBatchFilters"].ToString();
      }
      if (!reader.IsDBNull(reader.GetOrdinal("AdditionalGroups"))) {
        user.AdditionalGroups = reader["AdditionalGroups"].ToString();
      }
      return user;
    }

    #endregion
  }
}
