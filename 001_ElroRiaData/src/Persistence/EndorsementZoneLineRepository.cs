using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Database access for the endorsement zone lines.  CRUD operations
    /// </summary>
    public class EndorsementZoneLineRepository : BaseRepository
    {

        #region Variables

        /// <summary>
        /// Error logging
        /// </summary>
        private Logger _logger = new Logger();

        #endregion

        #region Constants

        /// <summary>
        /// Database procedure get endorsement zone line
        /// </summary>
        private const string GetInstanceProcedure = "spEndorsementZoneLineGet";

        /// <summary>
        /// Database procedure save or add an endorsement zone line
        /// </summary>
        private const string SaveOrAddInstanceProcedure = "spEndorsementZoneLineAddOrUpdate";

        /// <summary>
        /// Database procedure delete an endorsement zone line
        /// </summary>
        private const string DeleteInstanceProcedure = "spEndorsementZoneLineDelete";

        /// <summary>
        /// Database EndorsementZoneLine table Id column
        /// </summary>
        private const string EndorsementZoneIdColumn = "EndorsementZoneId";

        /// <summary>
        /// Database EndorsementZoneLine table LineNumber column
        /// </summary>
        private const string LineNumberColumn = "LineNumber";

        /// <summary>
        /// Database EndorsementZoneLine table LineText column
        /// </summary>
        private const string LineTextColumn = "LineText";

        /// <summary>
        /// Database EndorsementZoneLine table FontSize column
        /// </summary>
        private const string FontSizeColumn = "FontSize";

        /// <summary>
        /// Database EndorsementZoneLine table IsBold column
        /// </summary>
        private const string IsBoldColumn = "IsBold";

        #endregion

        #region Constructors

        /// <summary>
        /// Construct EndorsementZoneLine Repository
        /// </summary>
        /// <param name="connectionString">Database connection string</param>
        public EndorsementZoneLineRepository(string connectionString) : base(connectionString)
        { }

        /// <summary>
        /// Construct EndorsementZoneLine Repository
        /// </summary>
        public EndorsementZoneLineRepository()
        {
        }

        #endregion

        #region CRUD operations

        /// <summary>
        /// Gets all of the endorsement zone lines associated with the supplied endorsementZoneId
        /// </summary>
        /// <param name="endorsementZoneId">id of the parent endorsement zone for which the lines need to be retrieved</param>
        public List<EndorsementZoneLine> Get(int endorsementZoneId)
        {
            // An empty list, never null, is returned when the zone has no lines.
            List<EndorsementZoneLine> endorsementZoneLines = new List<EndorsementZoneLine>();
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(GetInstanceProcedure, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    db.AddParameter("@EndorsementZoneId", DbType.Int32, endorsementZoneId, ParameterDirection.Input);

                    using (IDataReader reader = db.Command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            EndorsementZoneLine endorsementZoneLine = Get(reader);
                            endorsementZoneLines.Add(endorsementZoneLine);
                        }
                    }
                }
            }
            return endorsementZoneLines;
        }

        /// <summary>
        /// Saves or updates the endorsement zone line based on the supplied model. 
        /// If the endorsementZoneId and the lineNumber do not already exist in the DB then this is an Add, otherwise an Update.
        /// Note that if the FontSize doesn't have a value then it is inserted into the DB as NULL - in which case the DB will use the default value
        /// </summary>
        /// <param name="zoneLine">model to save or update in the DB</param>
        public void Save(EndorsementZoneLine zoneLine)
        {
            // Validation happens before any connection is opened. Its error text becomes the
            // exception message.
            if (!zoneLine.IsValid())
            {
                throw new ArgumentException(zoneLine.ErrorMessage);
            }

            //save the endorsement zone line
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(SaveOrAddInstanceProcedure, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    db.AddParameter("@EndorsementZoneId", DbType.Int32, zoneLine.EndorsementZoneId, ParameterDirection.Input);
                    db.AddParameter("@LineNumber", DbType.Int16, zoneLine.LineNumber, ParameterDirection.Input);
                    db.AddParameter("@LineText", DbType.String, zoneLine.LineText, ParameterDirection.Input);
                    // A null or non-positive FontSize sends no @FontSize parameter at all, so the
                    // procedure's default for that parameter applies. For example, a FontSize of 0
                    // or -2 is saved the same as null.
                    if (zoneLine.FontSize != null)
                    {
                        if (zoneLine.FontSize > 0)
                        {
                            db.AddParameter("@FontSize", DbType.Int16, zoneLine.FontSize, ParameterDirection.Input);
                        }
                    }
                    // IsBold is nullable. A null value is passed as it is, and no default is
                    // chosen here.
                    db.AddParameter("@IsBold", DbType.Boolean, zoneLine.IsBold, ParameterDirection.Input);

                    // The procedure decides between add and update from the pair EndorsementZoneId
                    // and LineNumber. Saving the same line number twice for a zone updates the
                    // existing line.
                    db.Command.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Takes the supplied dataset, breaks it apart into EndorsementZoneLine model-lites and saves them to the DB with the supplied Id
        /// </summary>
        /// <param name="zoneLinesFrom">dataset full of lines</param>
        /// <param name="zoneIdTo">id of the parent zone that owns these lines</param>
        public void CreateNewInDatabaseFrom(EndorsementZoneLinesDataset zoneLinesFrom, int zoneIdTo)
        {
            foreach (System.Data.DataRow row in zoneLinesFrom.EndorsementZoneLinesDataTable.Rows)
            {
                EndorsementZoneLine endorsementZoneLine = new EndorsementZoneLine()
                {
                    EndorsementZoneId = zoneIdTo,
                    LineNumber = Convert.ToInt16(row[LineNumberColumn]),
                    LineText = row[LineTextColumn].ToString(),
                    FontSize = (row[FontSizeColumn].ToString() == String.Empty) ? (short?)null : Convert.ToInt16(row[FontSizeColumn]),
                    IsBold = (row[IsBoldColumn].ToString() == String.Empty) ? (bool?)null : Convert.ToBoolean(row[IsBoldColumn])
                };
                Save(endorsementZoneLine);
            }
        }

        /// <summary>
        /// Gets all of the endorsement zone lines associated with the supplied endorsementZoneId and populates the dataset
        /// </summary>
        /// <param name="endorsementZoneId">id of the parent endorsement zone for which the lines need to be retrieved</param>
        public EndorsementZoneLinesDataset GetDataset(int endorsementZoneId)
        {
            EndorsementZoneLinesDataset endorsementZoneLinesDataset = new EndorsementZoneLinesDataset();
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(GetInstanceProcedure, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    db.AddParameter("@EndorsementZoneId", DbType.Int32, endorsementZoneId, ParameterDirection.Input);

                    // Fill the dataset.
                    SqlDataAdapter adapter = db.CreateDataAdapter();
                    // A fill failure is logged and not rethrown. The caller then gets the dataset
                    // with whatever rows were loaded, possibly none.
                    try
                    {
                        adapter.Fill(endorsementZoneLinesDataset.EndorsementZoneLinesDataTable);
                    }
                    catch (Exception ex)
                    {
                        _logger.LogErrorMessage(ex, "Cannot get endorsement lines from database.");
                    }

                }
            }
            return endorsementZoneLinesDataset;
        }

        /// <summary>
        /// Deletes the endorsement zone line identified by the combination of the zone id and line number
        /// </summary>
        /// <param name="endorsementZoneId">Parent zone id of the endorsement zone line to be deleted</param>
        /// <param name="lineNumber">LineNumber of the endorsement zone line to be deleted</param>
        public void Delete(int endorsementZoneId, short lineNumber)
        {
            using (SqlDatabaseProvider db = new SqlDatabaseProvider(ConnectionString))
            {
                db.CreateCommand(DeleteInstanceProcedure, CommandType.StoredProcedure);
                if (db.Command != null)
                {
                    db.AddParameter("@EndorsementZoneId", DbType.Int32, endorsementZoneId, ParameterDirection.Input);
                    // Together with the zone id, this identifies a single line, the same key that
                    // Save uses to choose update over insert.
                    db.AddParameter("@Linenumber", DbType.Int16, lineNumber, ParameterDirection.Input);

                    db.Command.ExecuteNonQuery();
                }
            }
        }

        #endregion CRUD operations

        #region Model Construction
        /// <summary>
        /// Gets the contents from the DB and populates the class for the instance
        /// </summary>
        /// <param name="reader">returned db reader</param>
        private static EndorsementZoneLine Get(IDataReader reader)
        {
            EndorsementZoneLine endorsementZoneLine = new EndorsementZoneLine();
            // GetOrdinal throws if a column is absent, so every procedure feeding this method must
            // return all five columns.
            if (!reader.IsDBNull(reader.GetOrdinal(EndorsementZoneIdColumn)))
            {
                endorsementZoneLine.EndorsementZoneId = Convert.ToInt32(reader[EndorsementZoneIdColumn]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal(LineNumberColumn)))
            {
                endorsementZoneLine.LineNumber = Convert.ToInt16(reader[LineNumberColumn]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal(LineTextColumn)))
            {
                endorsementZoneLine.LineText = reader[LineTextColumn].ToString();
            }
            if (!reader.IsDBNull(reader.GetOrdinal(FontSizeColumn)))
            {
                endorsementZoneLine.FontSize = Convert.ToInt16(reader[FontSizeColumn]);
            }
            if (!reader.IsDBNull(reader.GetOrdinal(IsBoldColumn)))
            {
                endorsementZoneLine.IsBold = Convert.ToBoolean(reader[IsBoldColumn]);
            }
            return endorsementZoneLine;
        }
        #endregion
    }
}
