/*
 * Reads, writes and deletes endorsement zone rows through three stored procedures, each call
 * opening its own SqlDatabaseProvider inside a using block. Both read methods run the same get
 * procedure: by zone Id for one record, or with an optional cash letter format filter for a list.
 * Each result row is mapped by the private reader overload. Once the zone rows are read, the
 * zones' lines are attached through EndorsementZoneLineRepository using the same connection
 * string. Save sends only the zone's own columns and copies the Id the procedure returns back onto
 * the zone.
 */
using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using System;
using System.Collections.Generic;
using System.Data;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Provides data persistence methods for the <see cref="EndorsementZone"/> data model.
    /// </summary>
    public class EndorsementZoneRepository : BaseRepository
    {
        private const string GetInstanceProcedure = "spEndorsementZoneGet";
        private const string SaveOrAddInstanceProcedure = "spEndorsementZoneAddOrUpdate";
        private const string DeleteInstanceProcedure = "spEndorsementZoneDelete";
        /// <summary>
        /// Initializes a new instance of the <see cref="EndorsementZoneRepository"/> class.
        /// </summary>
        /// <param name="connectionString">The connection string to use when initializing the repository.</param>
        public EndorsementZoneRepository(string connectionString)
            : base(connectionString)
        {
        }

        public EndorsementZoneRepository()
        {
        }

        /// <summary>
        /// Gets an instance of the specified data model.
        /// </summary>
        /// <param name="endorsementZoneId">The Id of the data model instance to retrieved.</param>
        /// <returns>An instance of the specified data model.</returns>
        public EndorsementZone Get(int endorsementZoneId)
        {
            // Starts as a new object and only a mapped row replaces it, so the method never
            // returns null. If no row matches, or no command was created, the caller gets this
            // default zone.
            EndorsementZone returnValue = new EndorsementZone();
            using (SqlDatabaseProvider instance = new SqlDatabaseProvider(ConnectionString))
            {
                instance.CreateCommand(GetInstanceProcedure, CommandType.StoredProcedure);
                if (instance.Command != null)
                {
                    instance.AddParameter("@Id", DbType.Int32, endorsementZoneId, ParameterDirection.Input);
                    using (IDataReader reader = instance.Command.ExecuteReader())
                    {
                        // Every row overwrites returnValue, so if the procedure returned several
                        // rows the last one would win.
                        while (reader.Read())
                        {
                            returnValue = Get(reader);
                        }
                    }
                }
            }
            // The reader overload always returns an object, so this branch always runs. For an
            // unmatched Id the line lookup uses the default zone's Id.
            if (returnValue != null)
            {
                // Lines are loaded only after the first provider has been disposed, through a
                // separate repository with the same connection string.
                EndorsementZoneLineRepository repository = new EndorsementZoneLineRepository(ConnectionString);
                returnValue.EndorsementZoneLines = repository.Get(returnValue.Id);
            }
            return returnValue;
        }

        /// <summary>
        /// Passing null returns every zone the procedure yields; passing a value narrows the list
        /// to that cash letter format.
        /// </summary>
        public List<EndorsementZone> GetList(int? cashLetterFormatId = null)
        {
            List<EndorsementZone> returnValue = new List<EndorsementZone>();
            using (SqlDatabaseProvider instance = new SqlDatabaseProvider(ConnectionString))
            {
                instance.CreateCommand(GetInstanceProcedure, CommandType.StoredProcedure);
                if (instance.Command != null)
                {
                    // When no filter is given, the parameter is left off entirely rather than sent
                    // as a database null.
                    if (cashLetterFormatId.HasValue)
                    {
                        instance.AddParameter("@CashLetterFormatId", DbType.Int32, cashLetterFormatId, ParameterDirection.Input);
                    }
                    using (IDataReader reader = instance.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            EndorsementZone endorsementZone = Get(reader);
                            returnValue.Add(endorsementZone);
                        }
                    }
                }
            }
            // Lines are loaded one zone at a time after the reader closes, so five zones mean one
            // list query plus five line queries.
            if (returnValue.Count > 0)
            {
                EndorsementZoneLineRepository repository = new EndorsementZoneLineRepository(ConnectionString);
                foreach (EndorsementZone item in returnValue)
                {
                    item.EndorsementZoneLines = repository.Get(item.Id);
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Saves the supplied data model to the database.
        /// </summary>
        /// <param name="zone">The instance to save.</param>
        /// <returns>A value from the supplied data model that was saved.</returns>
        public int Save(EndorsementZone zone)
        {
            // Validation happens before any connection is opened; an invalid zone throws with the
            // model's own error message and nothing is written.
            if (!zone.IsValid())
            {
                throw new ArgumentException(zone.ErrorMessage);
            }
            using (SqlDatabaseProvider instance = new SqlDatabaseProvider(ConnectionString))
            {
                instance.CreateCommand(SaveOrAddInstanceProcedure, CommandType.StoredProcedure);
                if (instance.Command != null)
                {
                    // @Id is InputOutput, so the procedure receives the current Id and sends back
                    // the Id it stored. That returned value is read after ExecuteNonQuery.
                    instance.AddParameter("@Id", DbType.Int32, zone.Id, ParameterDirection.InputOutput);
                    instance.AddParameter("@CashLetterFormatId", DbType.Int32, zone.CashLetterFormatId, ParameterDirection.Input);
                    instance.AddParameter("@ViewName", DbType.String, zone.ViewName, ParameterDirection.Input);
                    instance.AddParameter("@ZoneName", DbType.String, zone.ZoneName, ParameterDirection.Input);
                    instance.AddParameter("@X", DbType.Decimal, zone.X, ParameterDirection.Input);
                    instance.AddParameter("@Y", DbType.Decimal, zone.Y, ParameterDirection.Input);
                    instance.AddParameter("@Width", DbType.Decimal, zone.Width, ParameterDirection.Input);
                    instance.AddParameter("@Height", DbType.Decimal, zone.Height, ParameterDirection.Input);
                    instance.AddParameter("@Font", DbType.String, zone.Font, ParameterDirection.Input);
                    // FontSize is sent as a 16-bit value, which matches the Convert.ToInt16 used
                    // when reading the column back.
                    instance.AddParameter("@FontSize", DbType.Int16, zone.FontSize, ParameterDirection.Input);
                    instance.AddParameter("@Justification", DbType.String, zone.Justification, ParameterDirection.Input);
                    instance.AddParameter("@Orientation", DbType.String, zone.Orientation, ParameterDirection.Input);
                    instance.AddParameter("@IsBold", DbType.Boolean, zone.IsBold, ParameterDirection.Input);

                    // Only the zone's own columns are sent; EndorsementZoneLines on the zone are
                    // not written by this method.
                    instance.Command.ExecuteNonQuery();

                    IDataParameter id = (IDataParameter)instance.Command.Parameters["@Id"];
                    // The returned Id is written onto the caller's zone object, so the object is
                    // updated in place as well as returned.
                    zone.Id = (int)id.Value;
                }
            }
            return zone.Id;
        }

        /// <summary>
        /// Deletes the specified data model instance.
        /// </summary>
        /// <param name="endorsementZoneId">The Id of the instance to delete.</param>
        public void Delete(int endorsementZoneId)
        {
            using (SqlDatabaseProvider instance = new SqlDatabaseProvider(ConnectionString))
            {
                // Only the Id is sent; this method itself does nothing with the zone's lines.
                instance.CreateCommand(DeleteInstanceProcedure, CommandType.StoredProcedure);
                if (instance.Command != null)
                {
                    instance.AddParameter("@Id", DbType.Int32, endorsementZoneId, ParameterDirection.Input);
                    instance.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Gets an instance of the data model from an <see cref="IDataReader"/>.
        /// </summary>
        /// <param name="reader">The <see cref="IDataReader"/> instance that contains
        /// the data model values.</param>
        /// <returns>An instance of the data model.</returns>
        private static EndorsementZone Get(IDataReader reader)
        {
            // Any column that holds a database null is skipped, so the matching property keeps
            // whatever value the EndorsementZone constructor gives it.
            EndorsementZone returnValue = new EndorsementZone();
            // GetOrdinal looks each column up by name, so the get procedure's result set must
            // contain all fourteen columns read here, including CashLetterFormatName.
            if (!reader.IsDBNull(reader.GetOrdinal("Id")))
            {
                returnValue.Id = Convert.ToInt32(reader["Id"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("CashLetterFormatId")))
            {
                returnValue.CashLetterFormatId = Convert.ToInt32(reader["CashLetterFormatId"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("ViewName")))
            {
                returnValue.ViewName = reader["ViewName"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("ZoneName")))
            {
                returnValue.ZoneName = reader["ZoneName"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("X")))
            {
                returnValue.X = Convert.ToDecimal(reader["X"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Y")))
            {
                returnValue.Y = Convert.ToDecimal(reader["Y"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Width")))
            {
                returnValue.Width = Convert.ToDecimal(reader["Width"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Height")))
            {
                returnValue.Height = Convert.ToDecimal(reader["Height"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Font")))
            {
                returnValue.Font = reader["Font"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("FontSize")))
            {
                returnValue.FontSize = Convert.ToInt16(reader["FontSize"]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Justification")))
            {
                returnValue.Justification = reader["Justification"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("Orientation")))
            {
                returnValue.Orientation = reader["Orientation"].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal("IsBold")))
            {
                returnValue.IsBold = Convert.ToBoolean(reader["IsBold"]);
            }
            // CashLetterFormatName is read here but never sent by Save, so its value comes only
            // from the get procedure's result set.
            if (!reader.IsDBNull(reader.GetOrdinal("CashLetterFormatName")))
            {
                returnValue.CashLetterFormatName = reader["CashLetterFormatName"].ToString();
            }

            return returnValue;
        }
    }
}
