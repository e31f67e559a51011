/*
 * Reads, saves and deletes notes attached to a transaction through three stored procedures, with
 * each method opening and disposing its own database provider. Get runs the fetch procedure and
 * maps each row with the private static Get(reader). That method builds TransactionNoteUserName
 * objects so an optional UserName column can be carried along. The list Save calls the single Save
 * for each note and stores the returned id back on it. Delete and DeleteByItemId both go through
 * the private Delete, which sends either a note id or a transaction id and logs how many rows were
 * removed.
 */
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using MelsaRia.Tools.Extensions;
using System;
using System.Collections.Generic;
using System.Data;

namespace ElroRia.Data.Persistence
{
    public class TransactionNotesRepository : BaseRepository
    {
        private const string GetForItemProcedure = "spTransactionNotesGet";
        private const string SaveOrAddProcedure = "spTransactionNotesAddOrUpdate";
        private const string DeleteProcedure = "spTransactionNotesDelete";

        public TransactionNotesRepository(string connectionString)
            : base(connectionString)
        {
        }

        public TransactionNotesRepository()
        {
            // left intentionally blank
        }

        /// <summary>
        /// Returns an empty list, never null, when no rows come back or the command could not be
        /// created.
        /// </summary>
        public List<TransactionNotes> Get(long transactionId)
        {
            var transactionNotesList = new List<TransactionNotes>();

            using (var dbProvider = new SqlDatabaseProvider(ConnectionString))
            {
                dbProvider.CreateCommand(TransactionNotesRepository.GetForItemProcedure, CommandType.StoredProcedure);

                if (dbProvider.Command != null)
                {
                    dbProvider.AddParameter("@TransactionId", DbType.Int64, transactionId, ParameterDirection.Input);

                    using (var reader = dbProvider.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            transactionNotesList.Add(TransactionNotesRepository.Get(reader));
                        }
                    }
                }
            }

            return transactionNotesList;
        }

        /// <summary>
        /// Saves a list of transaction notes
        /// </summary>
        /// <param name="transactionNotesList">List of transaction notes to add or update.</param>
        public void Save(List<TransactionNotes> transactionNotesList)
        {
            // Notes are saved one at a time in list order, each in its own call. If one throws,
            // the notes before it are already saved with their ids set, and the rest are not
            // touched.
            foreach (var notes in transactionNotesList)
            {
                notes.Id = this.Save(notes);
            }
        }

        /// <summary>
        /// Saves a transaction note 
        /// </summary>
        /// <param name="transactionNote">Transaction note record to add or update.</param>
        /// <returns>The note id.</returns>
        public long Save(TransactionNotes transactionNote)
        {
            if (transactionNote == null)
            {
                throw new ArgumentNullException("transactionNote", "The transaction note must be specified and cannot be null.");
            }

            // Recorded before the save because the @Id output is only read back for new notes. An
            // id of 0 or below marks a note to be added.
            var newNoteRecord = transactionNote.Id <= 0;

            // Validation runs before any database work, so an invalid note never reaches the
            // procedure.
            if (transactionNote.IsValid() == false)
            {
                throw new ArgumentNullException(transactionNote.ErrorMessage);
            }

            using (var dbProvider = new SqlDatabaseProvider(ConnectionString))
            {
                dbProvider.CreateCommand(TransactionNotesRepository.SaveOrAddProcedure, CommandType.StoredProcedure);

                if (dbProvider.Command != null)
                {
                    // @Id is input-output: an existing id is sent so the row can be updated, and
                    // for a new note the value the procedure leaves here is read back below.
                    dbProvider.AddParameter("@Id", DbType.Int64, transactionNote.Id, ParameterDirection.InputOutput);
                    dbProvider.AddParameter("@TransactionId", DbType.Int64, transactionNote.TransactionId, ParameterDirection.Input);
                    dbProvider.AddParameter("@LastUpdated", DbType.DateTime, transactionNote.LastUpdated, ParameterDirection.Input);
                    dbProvider.AddParameter("@Notes", DbType.String, transactionNote.Notes, ParameterDirection.Input);
                    dbProvider.AddParameter("@Userid", DbType.Int32, transactionNote.UserId, ParameterDirection.Input);

                    dbProvider.Command.ExecuteNonQuery();

                    if (newNoteRecord)
                    {
                        var idOutputParameter = (IDataParameter)dbProvider.Command.Parameters["@Id"];
                        // For example, a note sent with Id 0 whose procedure sets @Id to 57 leaves
                        // here with Id 57, and that same value is returned and written back by the
                        // list Save.
                        transactionNote.Id = (long)idOutputParameter.Value;
                    }
                }
            }

            // If no command could be created, the id passed in is returned unchanged.
            return transactionNote.Id;
        }

        public int Delete(long id, int userId)
        {
            return this.Delete(id, null, userId);
        }

        public int DeleteByItemId(long transactionId, int userId)
        {
            return this.Delete(null, transactionId, userId);
        }

        /// <summary>
        /// Deletes transaction notes.
        /// NOTE: One or other of id or itemId are required for the delete operation.
        /// </summary>
        /// <param name="id">The transaction note id.</param>
        /// <param name="transactionId">The transaction Id.</param>
        /// <param name="userId">The user id to use.</param>
        /// <returns>The number of records deleted.</returns>
        private int Delete(long? id, long? transactionId, int userId)
        {
            var recordsDeleted = 0;

            var logger = new Logger(AuditType.Delete);

            using (var dbProvider = new SqlDatabaseProvider(ConnectionString))
            {
                dbProvider.CreateCommand(TransactionNotesRepository.DeleteProcedure, CommandType.StoredProcedure);

                if (dbProvider.Command != null)
                {
                    // id wins when both are given. If both are null, only @UserId and the output
                    // parameter are sent.
                    if (id.HasValue)
                    {
                        dbProvider.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);
                    }
                    else if (transactionId.HasValue)
                    {
                        dbProvider.AddParameter("@TransactionId", DbType.Int64, transactionId, ParameterDirection.Input);
                    }

                    dbProvider.AddParameter("@UserId", DbType.Int32, userId, ParameterDirection.Input);
                    // The 0 in recordsDeleted is only the starting value, and the real count is
                    // taken from this output parameter after execution.
                    dbProvider.AddParameter("@notesDeleted", DbType.Int32, recordsDeleted, ParameterDirection.Output);
                    dbProvider.Command.ExecuteNonQuery();

                    recordsDeleted = (int)((IDataParameter)dbProvider.Command.Parameters["@notesDeleted"]).Value;
                }
            }

            // A count of zero, including when no command could be created, is logged as an error
            // but still returned rather than thrown.
            if (recordsDeleted != 0)
            {
                logger.LogInformationMessage($"Deleted {recordsDeleted} transaction note records. User {userId}.");
            }
            else
            {
                logger.LogErrorMessage($"Could not delete transaction note record(s) User id {userId}.");
            }

            return recordsDeleted;
        }


        private static TransactionNotes Get(IDataReader reader)
        {
            var userName = string.Empty;

            // UserName is the only column checked with HasColumn, so the fetch procedure may leave
            // it out. The other columns are looked up by ordinal without that check, so they must
            // be present.
            if (reader.HasColumn("UserName") && !reader.IsDBNull(reader.GetOrdinal("UserName")))
            {
                userName = reader["UserName"].ToString();
            }

            var transactionNote = new TransactionNoteUserName(userName);

            // A NULL column leaves the property at whatever the new object holds by default.
            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                transactionNote.Id = Convert.ToInt64(reader["Id"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("TransactionId")))
            {
                transactionNote.TransactionId = Convert.ToInt64(reader["TransactionId"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("LastUpdated")))
            {
                transactionNote.LastUpdated = Convert.ToDateTime(reader["LastUpdated"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("Notes")))
            {
                transactionNote.Notes = reader["Notes"].ToString();
            }

            if (!reader.IsDBNull(reader.GetOrdinal("UserId")))
            {
                transactionNote.UserId = Convert.ToInt32(reader["UserId"]);
            }

            return transactionNote;
        }
    }

    /// <summary>
    /// Transaction class containing user name
    /// </summary>
    internal class TransactionNoteUserName : TransactionNotes
    {
        /// <summary>
        /// Initialises this class.
        /// </summary>
        /// <param name="userName">The user name to use.</param>
        public TransactionNoteUserName(string userName)
        {
            // userName is an empty string when the reader had no UserName column or it was NULL.
            this.UserName = userName;
        }

    } // TransactionNoteUserName
}
