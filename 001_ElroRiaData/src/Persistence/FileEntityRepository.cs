using System;
using System.Collections.Generic;
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using System.Data;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// File Entity data store.
    /// </summary>
    public class FileEntityRepository : BaseRepository
    {
        /// <summary>
        /// Default timeout, in seconds, for purging records from the database.
        /// </summary>
        public const int DatabasePurgeTimeoutSecondsDefault = 60;

        /// <summary>
        /// Stored procedure for Get file.
        /// </summary>
        private const string GetFileProcedure = "spFileGet";
        /// <summary>
        /// Stored procedure for Save or Update file.
        /// </summary>
        private const string SaveOrAddFileProcedure = "spFileAddOrUpdate";
        /// <summary>
        /// Stored procedure for Delete file.
        /// </summary>
        private const string DeleteFileProcedure = "spFileDelete";
        /// <summary>
        /// Stored procedure for Get last file.
        /// </summary>
        private const string GetLastFileProcedure = "spFileGetLast";

        /// <summary>
        /// Stored procedure to purge files older than the specific date.
        /// </summary>
        private const string PurgeFilesProcedure = "spPurgeFiles";

        /// <summary>
        /// Stored procedure to get active and completed files
        /// by userId.
        /// </summary>
        private const string GetFilesByUserProcedure = "spFilesGetByUser";

        /// <summary>
        /// Stored procedure to get files calculation.
        /// </summary>
        private const string GetFilesCalculatedProcedure = "spFilesGetCalculated";

        /// <summary>
        /// Constructor for creating a database entity data store.
        /// </summary>
        /// <param name="connectionString">string is the connection string for the database.</param>
        public FileEntityRepository(string connectionString) : base(connectionString)
        {
        }

        /// <summary>
        /// Constructor for creating a database entity data store.
        /// </summary>
        public FileEntityRepository() : base()
        {
        }

        /// <summary>
        /// Get the FileEntity specified by the Id.
        /// </summary>
        /// <param name="id">long indicates the id of the item to get.</param>
        /// <returns>FileEntity.</returns>
        public FileEntity Get(long id)
        {
            FileEntity file = null;
            // Create a database provider (to access the database).
            using (DataAccess.SqlDatabaseProvider provider = new DataAccess.SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // Create the command to get the specified file.
                provider.CreateCommand(GetFileProcedure, CommandType.StoredProcedure);
                // Verify the command was successfully created.
                if (provider.Command != null)
                {
                    // Get(long) returns null when no row matches, unlike GetLast and
                    // GetLastFileByUser, which return an empty FileEntity.
                    provider.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);
                    // Execute the command and capture results in reader.
                    using (IDataReader reader = provider.Command.ExecuteReader())
                    {
                        // Read the results from reader.
                        if (reader.Read())
                        {
                            file = Get(reader);
                        }
                    }
                }
            }
            return file;
        }

        /// <summary>
        /// Get the data for the last file.
        /// </summary>
        /// <param name="createdByUserId">int will get the last file created by the specified user.</param>
        /// <returns>FileEntity represents the last file in the file table, or a FileEntity with a empty default value, when no records are found.</returns>
        public FileEntity GetLastFileByUser(int? createdByUserId = null)
        {
            // This starts as an empty FileEntity rather than null, so callers never get null here
            // and must check Id to see whether a row was found.
            FileEntity file = new FileEntity();
            // Create a database provider (to access the database).
            using (DataAccess.SqlDatabaseProvider provider = new DataAccess.SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // Create the command to get the specified file.
                provider.CreateCommand(GetLastFileProcedure, CommandType.StoredProcedure);
                // Verify the command was successfully created.
                if (provider.Command != null)
                {
                    // With no user given, the parameter is left off entirely, so the procedure's
                    // own default decides which file counts as last.
                    if (createdByUserId.HasValue)
                        provider.AddParameter("@createdByUserId", DbType.Int32, createdByUserId, ParameterDirection.Input);

                    // Execute the command and capture results in reader.
                    using (IDataReader reader = provider.Command.ExecuteReader())
                    {
                        // Read the results from reader.
                        if (reader.Read())
                        {
                            // Only the first row is read, and any further rows are ignored.
                            file = Get(reader);
                        }
                    }
                }
            }
            return file;
        }

        /// <summary>
        ///  Get the data for the list of files.
        /// </summary>
        /// <param name="createdByUserId">
        /// It giver filter to get only the files created by the user.
        /// </param>
        /// <returns>List{FileEntity}</returns>
        public List<FileEntity> GetFilesByUser(int? createdByUserId = null)
        {
            // An empty list, never null, comes back when nothing matches or the command could not
            // be created.
            List<FileEntity> fileList = new List<FileEntity>();
            // Create a database provider (to access the database).
            using (var provider = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // Create the command to get the specified file.
                provider.CreateCommand(GetFilesByUserProcedure, CommandType.StoredProcedure);
                // Verify the command was successfully created.
                if (provider.Command != null)
                {
                    // The parameter is left off rather than sent as DBNull, so the procedure's
                    // default applies when no user is given.
                    if (createdByUserId.HasValue)
                        provider.AddParameter("@createdByUserId", DbType.Int32, createdByUserId,
                            ParameterDirection.Input);

                    // Execute the command and capture results in reader.
                    using (IDataReader reader = provider.Command.ExecuteReader())
                    {
                        // Read the results from reader.
                        while (reader.Read())
                        {
                            fileList.Add(Get(reader));
                        }
                    }
                }
            }

            return fileList;
        }

        /// <summary>
        /// Get the list of calculated file, based on the criteria parameters.
        /// </summary>
        /// <param name="startDate">DateTime filter data to be greater than the start date.</param>
        /// <param name="endDate">DateTime filter data to be less than the end date.</param>
        /// <returns>List{FileEntity}</returns>
        public List<FileEntity> GetFilesCalculated(DateTime startDate, DateTime endDate)
        {
            List<FileEntity> fileList = new List<FileEntity>();
            // Create a database provider (to access the database).
            using (DataAccess.SqlDatabaseProvider provider = new DataAccess.SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // Create the command to get the specified file.
                provider.CreateCommand(GetFilesCalculatedProcedure, CommandType.StoredProcedure);
                // Verify the command was successfully created.
                if (provider.Command != null)
                {
                    // Both dates are passed as given, without any check that startDate comes
                    // before endDate.
                    provider.AddParameter("@StartDate", DbType.DateTime, startDate, ParameterDirection.Input);
                    provider.AddParameter("@EndDate", DbType.DateTime, endDate, ParameterDirection.Input);

                    // Execute the command and capture results in reader.
                    using (IDataReader reader = provider.Command.ExecuteReader())
                    {
                        // Read the results from reader.
                        while (reader.Read())
                        {
                            // Each row must carry the base file columns as well as every
                            // calculated column, because GetOrdinal throws when a named column is
                            // missing.
                            var f = Get(reader);
                            PopulateCalculatedFields(reader, f);
                            fileList.Add(f);
                        }
                    }
                }
            }
            return fileList;
        }

        /// <summary>
        /// Get the data for the last file.
        /// </summary>
        /// <param name="createdByUserId">int will get the last file created by the specified user.</param>
        /// <returns>FileEntity represents the last file in the file table, or a FileEntity with a empty default value, when no records are found.</returns>
        public FileEntity GetLast(int? createdByUserId = null)
        {
            // This does the same work as GetLastFileByUser through the same procedure, so any
            // change to one should be made to both.
            var file = new FileEntity();
            // Create a database provider (to access the database).
            using (DataAccess.SqlDatabaseProvider provider = new DataAccess.SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // Create the command to get the specified file.
                provider.CreateCommand(GetLastFileProcedure, CommandType.StoredProcedure);
                // Verify the command was successfully created.
                if (provider.Command != null)
                {
                    // The parameter is only added when a user is given, so the procedure's default
                    // applies otherwise.
                    if (createdByUserId.HasValue) 
                        provider.AddParameter("@createdByUserId", DbType.Int32, createdByUserId, ParameterDirection.Input);
                    // Execute the command and capture results in reader.
                    using (IDataReader reader = provider.Command.ExecuteReader())
                    {
                        // Read the results from reader.
                        if (reader.Read())
                        {
                            file = Get(reader);
                        }
                    }
                }
            }
            return file;
        }


        /// <summary>
        /// Save the data for the specified FileEntity in the database.
        /// </summary>
        /// <param name="file">FileEntity is the file data to save.</param>
        /// <returns>
        /// long represents the newly created Id for the file, if successful.  If not successful, returns 0 or a negative number.
        /// </returns>
        public long Save(FileEntity file)
        {
            if (file == null)
            {
                // The single string here fills the parameter-name slot of ArgumentNullException,
                // not the message slot.
                throw new ArgumentNullException("The file data must be specified; cannot save null file data to the database.");
            }

            bool isNew = false;
            // Any Id of zero or below marks a new record, so only then is the generated Id read
            // back after the insert.
            if (file.Id <= 0)
            {
                isNew = true;
            }

            // Validation runs before any connection is opened, so an invalid file never reaches
            // the database.
            if (!file.IsValid())
            {
                throw new Exception(string.Format("Cannot save file to the database.  Error: {0}",
                    file.ErrorMessage));
            }

            // Create a database provider (to access the database).
            using (DataAccess.SqlDatabaseProvider provider = new DataAccess.SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // Create the command to run the insert stored procedure.
                provider.CreateCommand(SaveOrAddFileProcedure, CommandType.StoredProcedure);
                // Verify the command was successfully created.
                if (provider.Command != null)
                {
                    // Add the parameters for the stored procedure, from the FileData.
                    provider.AddParameter("@Id", DbType.Int64, file.Id, ParameterDirection.InputOutput);
                    provider.AddParameter("@Name", DbType.String, file.Name, ParameterDirection.Input);
                    provider.AddParameter("@DateCreated", DbType.DateTime, file.DateCreated, ParameterDirection.Input);
                    provider.AddParameter("@CreatedByUserId", DbType.Int32, file.CreatedByUserId, ParameterDirection.Input);
                    
                    // The @Id parameter is InputOutput, which sends the current Id in and lets the
                    // procedure write back the new one.
                    provider.Command.ExecuteNonQuery();
                    // If we are adding the record, return the newly assigned id.
                    if (isNew)
                    {
                        // Get the Id assigned to the parameter
                        IDataParameter param = (IDataParameter)provider.Command.Parameters["@Id"];
                        // Set the Id value on the file object.
                        file.Id = (long)param.Value;
                    }
                }
            }
            // When the command could not be created, nothing runs and the Id passed in comes back
            // unchanged, which is zero or negative for a new file.
            return file.Id;
        }

        /// <summary>
        /// Delete the specified FileEntity item from the database.
        /// </summary>
        /// <param name="id">long is the FileEntity id.</param>
        public void Delete(long id)
        {
            // Create a database provider (to access the database).
            using (DataAccess.SqlDatabaseProvider provider = new DataAccess.SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // Create the command to run the delete stored procedure.
                provider.CreateCommand(DeleteFileProcedure, CommandType.StoredProcedure);
                // Verify the command was successfully created.
                if (provider.Command != null)
                {
                    // Add the Id parameter for the stored procedure.
                    provider.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);
                    provider.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Purge files to the specified purge date.
        /// </summary>
        /// <param name="purgeDate">
        /// DateTime indicates that only files older than this date should be purged.
        /// </param>
        /// <param name="createdByUserId">
        /// int indicates only to purge files created by the specified userid.
        /// </param>
        /// <param name="includeItemsWithoutFile">When true, will include CheckItems that have no FileId (created NOT from a file upload)
        /// when purging Batches and Transactions.
        /// </param>
        /// <param name="purgeTimeoutSeconds">
        /// int indicates the amount of time in which the batch of records can be purged.  Default value is 60 seconds.
        /// </param>
        /// <returns>EntityCounts of the purged records.</returns>
        public EntityCounts PurgeFiles(
            DateTime purgeDate,
            int? createdByUserId = null,
            bool includeItemsWithoutFile = false,
            int purgeTimeoutSeconds = FileEntityRepository.DatabasePurgeTimeoutSecondsDefault)
        {
            var counts = new EntityCounts();
            // Create a database provider (to access the database).
            using (DataAccess.SqlDatabaseProvider provider = new DataAccess.SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // Create the command to run the purge stored procedure.
                provider.CreateCommand(PurgeFilesProcedure, CommandType.StoredProcedure, purgeTimeoutSeconds);
                // Verify the command was successfully created.
                if (provider.Command != null)
                {
                    // Add the parameters for stored procedure.
                    provider.AddParameter("@PurgeDate", DbType.DateTime, purgeDate, ParameterDirection.Input);
                    // Unlike the read methods, a null user id is always sent here, so the
                    // procedure receives the parameter with no value.
                    provider.AddParameter("@CreatedByUserId", DbType.Int32, createdByUserId, ParameterDirection.Input);
                    provider.AddParameter("@IncludeItemsWithoutFile", DbType.Boolean, includeItemsWithoutFile, ParameterDirection.Input);

                    // The values passed for these output parameters are only placeholders; the
                    // real counts are read back after the command runs.
                    provider.AddParameter("@TotalFilesPurged", DbType.Int32, counts.FileCount, ParameterDirection.Output);
                    provider.AddParameter("@TotalBatchesPurged", DbType.Int32, counts.BatchCount, ParameterDirection.Output);
                    provider.AddParameter("@TotalItemsPurged", DbType.Int32, counts.ItemCount, ParameterDirection.Output);
                    provider.AddParameter("@TotalTransactionsPurged", DbType.Int32, counts.TransactionCount, ParameterDirection.Output);

                    // The purge timeout given to CreateCommand applies to this call, with a
                    // default of 60 seconds.
                    provider.Command.ExecuteNonQuery();

                    // Each cast to int throws if the procedure leaves an output parameter as
                    // DBNull, so the procedure must set all four.
                    IDataParameter param = (IDataParameter)provider.Command.Parameters["@TotalFilesPurged"];
                    counts.FileCount = (int)param.Value;
                    param = (IDataParameter)provider.Command.Parameters["@TotalBatchesPurged"];
                    counts.BatchCount = (int)param.Value;
                    param = (IDataParameter)provider.Command.Parameters["@TotalItemsPurged"];
                    counts.ItemCount = (int)param.Value;
                    param = (IDataParameter)provider.Command.Parameters["@TotalTransactionsPurged"];
                    counts.TransactionCount = (int)param.Value;
                }
            }
            // If the command could not be created, every count in the result stays at its default
            // value.
            return counts;
        }

        /// <summary>
        /// Gets file record from the database reader.
        /// </summary>
        /// <param name="reader">IDataReader represents the data of a file record.</param>
        /// <returns>
        /// FileEntity represents the data found in the data reader.
        /// </returns>
        private static FileEntity Get(IDataReader reader)
        {
            FileEntity file = new FileEntity();
            // Every column is looked up by name, so the result set must contain all four, even
            // where a value is null.
            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                // Convert is used instead of a direct cast, so any numeric column type that fits
                // in an Int64 is accepted.
                file.Id = Convert.ToInt64(reader["Id"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Name")))
            {
                file.Name = reader["Name"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("DateCreated")))
            {
                file.DateCreated = Convert.ToDateTime(reader["DateCreated"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("CreatedByUserId")))
            {
                file.CreatedByUserId = Convert.ToInt32(reader["CreatedByUserId"]);
            }
            return file;
        }

        /// <summary>
        /// Populate file's calculated properties.
        /// </summary>
        /// <param name="reader">IDataReader represents the data of a file calculations.</param>
        /// <param name="file">FileEntity is the instance to be populated with calculated columns.</param>
        private static void PopulateCalculatedFields(IDataReader reader, FileEntity file)
        {
            // A null calculated column leaves that property at whatever value the entity starts
            // with, rather than setting it to zero.
            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemCount")))
            {
                file.CheckItemCount = Convert.ToInt32(reader["CheckItemCount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("ItemAmount")))
            {
                // The item amount is read as a decimal so currency totals keep their exact value.
                file.ItemAmount = Convert.ToDecimal(reader["ItemAmount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("MicrExceptionInReviewCount")))
            {
                file.MicrExceptionInReviewCount = Convert.ToInt32(reader["MicrExceptionInReviewCount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("AmountExceptionInReviewCount")))
            {
                file.AmountExceptionInReviewCount = Convert.ToInt32(reader["AmountExceptionInReviewCount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("ImageExceptionInReviewCount")))
            {
                file.ImageExceptionInReviewCount = Convert.ToInt32(reader["ImageExceptionInReviewCount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("DuplicateExceptionInReviewCount")))
            {
                file.DuplicateExceptionInReviewCount = Convert.ToInt32(reader["DuplicateExceptionInReviewCount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("AccountExceptionInReviewCount")))
            {
                file.AccountExceptionInReviewCount = Convert.ToInt32(reader["AccountExceptionInReviewCount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("CapturedCount")))
            {
                file.CapturedCount = Convert.ToInt32(reader["CapturedCount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemInReviewCount")))
            {
                file.CheckItemInReviewCount = Convert.ToInt32(reader["CheckItemInReviewCount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemIncludeCount")))
            {
                file.CheckItemIncludeCount = Convert.ToInt32(reader["CheckItemIncludeCount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("CheckItemExcludeCount")))
            {
                file.CheckItemExcludeCount = Convert.ToInt32(reader["CheckItemExcludeCount"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("CompleteCount")))
            {
                file.CompleteCount = Convert.ToInt32(reader["CompleteCount"]);
            }
        }
    }
}
