using System;
using ElroRia.Data.Tools;

namespace ElroRia.Data.Persistence
{
    /// <summary>
    /// Base class for persistence data stores.
    /// </summary>
    public class BaseRepository
    {

        /// <summary>
        /// Key describing connection string value in configuration file.
        /// </summary>
        protected string ConnectionString { get; set; }


        /// <summary>
        /// Initializes a new instance of the <see cref="BaseRepository"/> class.
        /// </summary>
        /// <param name="connectionString">string describes connection string for the database as described in the configuration file.</param>
        public BaseRepository(string connectionString)
        {
            // Null is rejected with its own exception type before the blank check, because calling
            // Trim on a null string would otherwise throw a NullReferenceException.
            if (connectionString == null)
                throw new ArgumentNullException("connectionString", "Cannot create BaseRepository.  Connection string is null.");

            // A string of only whitespace counts as empty, but the value is stored untrimmed.
            if (connectionString.Trim().Length == 0)
                throw new ArgumentException("Cannot create BaseRepository.  Connection string is empty.");

            ConnectionString = connectionString;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="BaseRepository"/> class.
        /// </summary>
        public BaseRepository()
        {
            // This constructor does no null or empty check, so a missing setting only fails when a
            // command is first run.
            var appConfiguration = new ApplicationConfiguration();
            this.ConnectionString = appConfiguration.WorkbenchDb;
        }
    }
}
