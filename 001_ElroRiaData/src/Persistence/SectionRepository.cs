/*
 * Reads and saves Section rows through two stored procedures, opening a new SqlDatabaseProvider
 * for each call. The three read methods call the same get procedure and differ only in the single
 * parameter they pass (@Id, @Code or @IsEnabled); all of them map rows with the private Get. Save
 * sends every field and writes a newly assigned id back onto the section it was given.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ElroRia.Data.Models;
using ElroRia.Data.DataAccess;

namespace ElroRia.Data.Persistence
{
    public class SectionRepository : BaseRepository
    {
        private const string GetProcedure = "spSectionGet";
        private const string SaveOrAddProcedure = "spSectionAddOrUpdate";

        public SectionRepository(string connectionString) : base(connectionString)
        { }
        public SectionRepository()
        { }

        /// <summary>
        /// Returns null when the procedure yields no row or the command could not be created; only
        /// the first row is mapped.
        /// </summary>
        public Section Get(int id)
        {
            Section section = null;

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(GetProcedure, CommandType.StoredProcedure); 
                if (sq.Command != null)
                {
                    sq.AddParameter("@Id", DbType.Int32, id, ParameterDirection.Input);

                    using (var reader = sq.Command.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            section = Get(reader);
                        }
                    }
                }
            }

            return section;           
        }

        public Section GetByCode(string code)
        {
            Section section = null;

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(GetProcedure, CommandType.StoredProcedure); 
                if (sq.Command != null)
                {
                    sq.AddParameter("@Code", DbType.String, code, ParameterDirection.Input);
                    using (var reader = sq.Command.ExecuteReader())
                    {
                        if (reader.Read())
                        {
                            section = Get(reader);
                        }
                    }
                }
            }
            return section;
        }

        /// <summary>
        /// Collects every returned row; the result is an empty list, not null, when nothing matches
        /// or no command was made.
        /// </summary>
        public List<Section> GetAll(bool? isEnabled)
        {
            List<Section> Sections = new List<Section>();

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(GetProcedure, CommandType.StoredProcedure); 
                if (sq.Command != null)
                {
                    sq.AddParameter("@IsEnabled", DbType.Boolean, isEnabled, ParameterDirection.Input);
                    using (var reader = sq.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            Sections.Add(Get(reader));
                        }
                    }
                }
            }
            return Sections;
        }

        public long Save(Section section)
        {
            if (section == null)
            {
                throw new ArgumentNullException("section", "The check type must be specified and cannot be null.");
            }
            bool isNew = false;

            if (section.Id <= 0)
            {
                isNew = true;
            }

            using (SqlDatabaseProvider sq = new SqlDatabaseProvider(ConnectionString, "System.Data.SqlClient"))
            {
                sq.CreateCommand(SaveOrAddProcedure, CommandType.StoredProcedure); 
                if (sq.Command != null)
                {
                    sq.AddParameter("@Id", DbType.Int32, section.Id, ParameterDirection.InputOutput);
                    sq.AddParameter("@Code", DbType.String, section.Code, ParameterDirection.Input);
                    sq.AddParameter("@Name", DbType.String, section.Name, ParameterDirection.Input);
                    sq.AddParameter("@IsPrivate", DbType.Boolean, section.IsPrivate, ParameterDirection.Input);
                    sq.AddParameter("@IsDefault", DbType.Boolean, section.IsDefault, ParameterDirection.Input);
                    sq.AddParameter("@IsEnabled", DbType.Boolean, section.IsEnabled, ParameterDirection.Input);
                    sq.AddParameter("@UserGroup", DbType.String, section.UserGroup, ParameterDirection.Input);
                    sq.Command.ExecuteNonQuery();
                    // Only new sections read the id back. For example, a section with Id 0 is
                    // saved, the procedure sets @Id to 42, and section.Id becomes 42 and is
                    // returned; existing ids come back unchanged.
                    if (isNew)
                    {
                        IDataParameter param2 = (IDataParameter)sq.Command.Parameters["@Id"];
                        section.Id = (int)param2.Value;
                    }
                }
            }

            return section.Id;
        }

        /// <summary>
        /// Every column is checked for DBNull before conversion, so null columns leave the
        /// Section's default values; GetOrdinal still requires each named column to be present in
        /// the result set.
        /// </summary>
        private static Section Get(IDataReader reader)
        {
            var section = new Section(); 

            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                section.Id = Convert.ToInt32(reader["Id"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Code")))
            {
                section.Code = reader["Code"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Name")))
            {
                section.Name = reader["Name"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("IsPrivate")))
            {
                section.IsPrivate = Convert.ToBoolean(reader["IsPrivate"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("IsDefault")))
            {
                section.IsDefault = Convert.ToBoolean(reader["IsDefault"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("IsEnabled")))
            {
                section.IsEnabled = Convert.ToBoolean(reader["IsEnabled"]);
            }

            if (!reader.IsDBNull(reader.GetOrdinal("UserGroup")))
            {
                section.UserGroup = reader["UserGroup"].ToString();
            }

            return section;
        }
    }
}
