using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using MelsaRia.Tools.Extensions;
using System;
using System.Collections.Generic;
using System.Data;

namespace ElroRia.Data.Persistence
{
    public class ItemNotesRepository : BaseRepository
    {
        // Select
        private const string GetForItemProcedure = "spItemNotesGet";
        // Add or Update
        private const string SaveOrAddProcedure = "spItemNotesAddOrUpdate";
        // Delete
        private const string DeleteProcedure = "spItemNotesDelete";

        public ItemNotesRepository(string connectionString) : base(connectionString) { }

        public ItemNotesRepository() { }

        ////get notes (may have more than one note per item)
        public List<ItemNotes> Get(long itemId)
        {
            var itemNotes = new List<ItemNotes>();

            using (var repo = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                repo.CreateCommand(GetForItemProcedure, CommandType.StoredProcedure, null);
                if (repo.Command != null)
                {
                    repo.AddParameter("@itemId", DbType.Int64, itemId, ParameterDirection.Input);
                    using (var reader = repo.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // Calls the private reader overload, which maps one row. Each row
                            // becomes its own note, since one item can have several.
                            itemNotes.Add(Get(reader));
                        }
                    }
                }
            }

            return itemNotes;
        }

        public void Save(List<ItemNotes> itemNotesList)
        {
            foreach (var note in itemNotesList)
            {
                // Each note's Id is updated in place, so after the loop the caller's list holds
                // the ids the database assigned to any new notes.
                note.Id = Save(note);
            }
        }

        public long Save(ItemNotes itemNote)
        {
            if (itemNote == null)
            {
                throw new ArgumentNullException("itemNote", "The item note must be specified and cannot be null.");
            }

            // Captured before the save because the procedure writes back into the Id parameter.
            // Checking afterwards would always see a positive id and could not tell an add from an
            // update.
            bool addingRecord = itemNote.Id <= 0;
            if (!itemNote.IsValid())
            {
                throw new ArgumentNullException(itemNote.ErrorMessage);
            }

            using (var repo = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                // Procedure determines whether to do an add or update based on whether the id exists
                repo.CreateCommand(SaveOrAddProcedure, CommandType.StoredProcedure, null);
                if (repo.Command != null)
                {
                    // InputOutput lets the same parameter send the existing id for an update and
                    // carry back the new id for an add.
                    repo.AddParameter("@Id", DbType.Int64, itemNote.Id, ParameterDirection.InputOutput);
                    repo.AddParameter("@ItemId", DbType.Int64, itemNote.ItemId, ParameterDirection.Input);
                    repo.AddParameter("@LastUpdated", DbType.DateTime, itemNote.LastUpdated, ParameterDirection.Input);
                    repo.AddParameter("@Notes", DbType.String, itemNote.Notes, ParameterDirection.Input);
                    repo.AddParameter("@UserId", DbType.Int32, itemNote.UserId, ParameterDirection.Input);

                    repo.Command.ExecuteNonQuery();
                    //if we just added a new note, we get the id back from the procedure
                    if (addingRecord)
                    {
                        var idParam = (IDataParameter)repo.Command.Parameters["@Id"];
                        // A direct cast to long assumes the procedure always returns a non-null id
                        // on an add. A null id would make the cast throw after the row may already
                        // be written.
                        itemNote.Id = (long)idParam.Value;
                    }
                }
            }

            return itemNote.Id;
        }

        /// <summary>
        ///  Deletes an item note at the caller's request. The caller must know the id to a
        ///  specific item note to delete it. This method returns zero if nothing is deleted.
        /// </summary>
        /// <param name="id">The id of the specific item note to delete.</param>
        /// <param name="userId">The userId of the user performing the delete.</param>
        /// <returns>The number of itemn notes records deleted.</returns>
        public int Delete(long id, int userId) {
            return Delete(id, null, userId);
        }

        /// <summary>
        ///  Deletes all item notes associated with the specified item id. This method returns zero if nothing is deleted.
        /// </summary>
        /// <param name="itemId">The id of the item whose notes we want to delete.</param>
        /// <param name="userId">The userId of the user performing the delete.</param>
        /// <returns>The number of itemn notes records deleted.</returns>
        public int DeleteByItemId(long itemId, int userId) {
            return Delete(null, itemId, userId);
        }

        private int Delete(long? id, long? itemId, int userId)
        {
            var notesDeleted = 0;
            var log = new Logger(AuditType.Delete);
            using (var repo = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                repo.CreateCommand(DeleteProcedure, CommandType.StoredProcedure, null);
                if (repo.Command != null)
                {
                    // Only one of the two filters is ever passed. A note id takes precedence over
                    // an item id, so the procedure never receives both.
                    if (id != null)
                    {
                        repo.AddParameter("@Id", DbType.Int64, id, ParameterDirection.Input);
                    } 
                    else if (itemId != null)
                    {
                        repo.AddParameter("@itemId", DbType.Int64, itemId, ParameterDirection.Input);
                    }
                    repo.AddParameter("@userId", DbType.Int32, userId, ParameterDirection.Input);
                    // The value sent is ignored because the parameter is output only. It is read
                    // back after the call to get the count.
                    repo.AddParameter("@notesDeleted", DbType.Int32, notesDeleted, ParameterDirection.Output);
                    repo.Command.ExecuteNonQuery();
                    // If the command could not be created, this line is skipped and the count
                    // stays zero, which is then logged as an error.
                    notesDeleted = (int)((IDataParameter)repo.Command.Parameters["@notesDeleted"]).Value;
                }
            }

            // A zero count is logged as an error whether the procedure deleted nothing or the
            // command was never run.
            if (notesDeleted != 0)
            {
                log.LogInformationMessage($"Deleted {notesDeleted} item note records. User {userId}.");
            } else
            {
                log.LogErrorMessage($"Could not delete item note record(s) User id {userId}.");
            }

            return notesDeleted;
        }

        private static ItemNotes Get(IDataReader reader)
        {
            string userNameValue = string.Empty;
            // UserName is optional in the result set. A missing column or a null value leaves an
            // empty name, not an exception.
            if (reader.HasColumn("UserName") && !reader.IsDBNull(reader.GetOrdinal("UserName")))
            {
                userNameValue = reader["UserName"].ToString();
            }

            var itemNote = new ItemNoteUserName(userNameValue);

            // Unlike UserName, these columns are looked up by ordinal, so each one must exist in
            // the result set. Null values leave the property at its default.
            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                itemNote.Id = Convert.ToInt64(reader["Id"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("ItemId")))
            {
                itemNote.ItemId = Convert.ToInt64(reader["ItemId"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("LastUpdated")))
            {
                itemNote.LastUpdated = Convert.ToDateTime(reader["LastUpdated"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Notes")))
            {
                itemNote.Notes = reader["Notes"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("UserId")))
            {
                itemNote.UserId = Convert.ToInt32(reader["UserId"]);
            }

            return itemNote;
        }
    }

    /// <summary>
    /// This class is used to get item notes. The user name who last updated 
    /// the note is stored in this class's UserName property.
    /// </summary>
    internal class ItemNoteUserName : ItemNotes
    {
        public ItemNoteUserName(string userName)
        {
            UserName = userName;
        }
    }
}
