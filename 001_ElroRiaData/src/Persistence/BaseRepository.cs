namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Holds the connection string for the repositories that derive from it. It is set once when
    /// constructed and cannot change afterwards.
    /// </summary>
    public class BaseRepository
    {
        public string ConnectionString
        {
            get;
            private set;
        }

        public BaseRepository(string connectionString)
        {
            ConnectionString = connectionString;
        }

        /// <summary>
        /// The parameterless form resolves the connection string named "ElroRia" at construction.
        /// </summary>
        public BaseRepository() : this(ElroRia.Data.DataAccess.SqlDatabaseProvider.GetConnectionStringByName("ElroRia"))
        {
        }
    }
}
