/*
 * Keeps one SQL Server connection string and, when in use, one open connection and one transaction
 * for a data access caller. Setting the connection string tags it with an application name taken
 * from the call stack. If no global connection string exists yet, it can also seed X9Settings and
 * load settings from the database. Open and Close replace or release the connection only when no
 * transaction is active. BeginTransaction first ends any pending transaction with a commit, then
 * opens a fresh connection. EndTransaction commits or rolls back and always disposes both objects.
 */
using System;
using System.Data.SqlClient;
using System.Threading;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Class to implement access to the database.
    /// </summary>
    public class ConnectionInfo
    {
        /// <summary>
        /// The connection string to the database.
        /// </summary>
        private string _ConnectionString = null;
        /// <summary>
        /// The connection string to the database.
        /// </summary>
        public string ConnectionString
        {
            get{return _ConnectionString;}
            set
            {
                _ConnectionString = value;
                // The prefix is added only when the text lacks "Application Name" (a
                // case-sensitive match), so assigning an already tagged string does not stack a
                // second prefix.
                if ((_ConnectionString != null) && (!_ConnectionString.Contains("Application Name")))
                    try
                    {
                        System.Diagnostics.StackTrace t = new System.Diagnostics.StackTrace(false);
                        bool bFound = false;
                        // Frames are scanned from the outermost call inward, so the first type
                        // whose full name contains neither "System." nor "Base" becomes the name.
                        // For example, a type named App.BaseRepo is skipped because "Base" appears
                        // anywhere in its name.
                        for (int i = t.FrameCount - 1; i >= 0; i--)
                        {
                            System.Diagnostics.StackFrame sf = t.GetFrame(i);
                            if ((sf != null) && (sf.GetMethod() != null) && (sf.GetMethod().DeclaringType != null))
                            {
                                var sClassName = sf.GetMethod().DeclaringType.FullName;
                                if ((sClassName != null) && (!sClassName.Contains("System.")) && (!sClassName.Contains("Base")))
                                {
                                    _ConnectionString = "Application Name=" + sClassName + ";" + _ConnectionString;
                                    bFound = true;
                                    break;
                                }
                            }
                        }
                        if (!bFound)
                            throw new System.Exception("Stack not available");
                    }
                    catch
                    {
                        // Reached when no frame qualifies or when stack inspection throws; the
                        // string is then prefixed with a fixed name instead.
                        _ConnectionString = "Application Name=DALSANO;" + _ConnectionString;
                    }
                // This runs inside the setter, so even the constructors can make the first tagged
                // connection string the global one and trigger a settings load.
                if ((string.IsNullOrEmpty(X9Settings.ConnectionString)) && (X9Settings.AutoLoad))
                {
                    X9Settings.ConnectionString = _ConnectionString;
                    X9Settings.LoadSettingsFromDb();
                }
            }
        }
        /// <summary>
        /// The sql transaction being used.
        /// </summary>
        public SqlTransaction SqlTrans { get; set; }
        /// <summary>
        /// The current connection to the database.
        /// </summary>
        public SqlConnection SqlConn { get; set; }

        /// <summary>
        /// While this is true, Open and Close do nothing, so code sharing this object cannot close
        /// the connection the transaction runs on.
        /// </summary>
        public bool InTransaction { get {return (SqlTrans != null); }}

        private void Init()
        {
            SqlConn = null;
            SqlTrans = null;
        }

        private Object connLock = new Object();

        public ConnectionInfo()
        {
            Init();
            // ConnectionString is still null at this point, so the default constructor always
            // takes X9Settings.ConnectionString through the tagging setter.
            if (string.IsNullOrEmpty(ConnectionString))
                ConnectionString = X9Settings.ConnectionString;
        }

        public ConnectionInfo(string _ConnectionString)
        {
            Init();
            this.ConnectionString = _ConnectionString;
        }

        public void Validate()
        {
            // Only checks that a string is present; it does not test the connection.
            if (string.IsNullOrEmpty(ConnectionString))
                throw new System.Exception("Connection string not set");
        }

        private void OpenConnection()
        {
            // A new connection object replaces SqlConn without disposing the old one, so callers
            // clear the old one first, as Open and EndTransaction do.
            SqlConn = new SqlConnection(ConnectionString);
            lock (connLock)
            {
                SqlConn.Open();
            }
            var tStart = DateTime.Now;
            var tTimeout = DateTime.Now.AddSeconds(5);
            bool bTimeout = false;
            // Polls for up to 5 seconds while the state is Connecting or Closed, reopening if it
            // fell back to Closed and yielding between checks. Any other final state, such as
            // Broken, ends in the "Unable to open" exception.
            while ((SqlConn.State == System.Data.ConnectionState.Connecting) || (SqlConn.State == System.Data.ConnectionState.Closed))
            {
                if (SqlConn.State == System.Data.ConnectionState.Closed)
                {
                    lock (connLock)
                    {
                        SqlConn.Open();
                    }
                }
                if (DateTime.Now.CompareTo(tTimeout) >= 0)
                {
                    bTimeout = true;
                    break;
                }
                Thread.Yield();
            }
            if (bTimeout)
                throw new System.Exception("Open sql connection timed-out");
            if (SqlConn.State != System.Data.ConnectionState.Open)
                throw new System.Exception("Unable to open sql connection");
        }

        /// <summary>
        /// Open the connection and create a recordset.
        /// </summary>
        public void Open()
        {
            if (!InTransaction)
            {
                if (SqlConn != null)
                {
                    lock (connLock)
                    {
                        SqlConn.Close();
                    }
                    SqlConn.Dispose();
                    SqlConn = null;
                }
                OpenConnection();
            }
        }
        /// <summary>
        /// Close the recordset and the connection.
        /// </summary>
        public void Close()
        {
            if ((!InTransaction) && (SqlConn != null))
            {
                lock (connLock)
                {
                    SqlConn.Close();
                }
                SqlConn.Dispose();
                SqlConn = null;
            }
        }
        /// <summary>
        /// Begin a sql transaction.
        /// </summary>
        public void BeginTransaction()
        {
            // Any pending transaction is committed and its connection disposed here, so a second
            // BeginTransaction call commits the first one.
            EndTransaction(true);
            try
            {
                OpenConnection();
                lock (connLock)
                {
                    SqlTrans = SqlConn.BeginTransaction();
                }
            }
            catch (System.Exception)
            {
                if (SqlTrans != null)
                {
                    SqlTrans.Dispose();
                    SqlConn = null;
                }
                if (SqlConn != null)
                {
                    lock (connLock)
                    {
                        SqlConn.Close();
                    }
                    SqlConn.Dispose();
                    SqlConn = null;
                }
                throw;
            }
        }
        /// <summary>
        /// End the sql transaction and save or abondon changes.
        /// </summary>
        public void EndTransaction(bool bCommit)
        {
            // The finally block disposes the transaction and the connection even when Commit or
            // Rollback throws, and that exception still propagates. With no transaction active, it
            // just closes a connection opened by Open.
            try
            {
                if (SqlTrans != null)
                {
                    if (bCommit)
                        SqlTrans.Commit();
                    else
                        SqlTrans.Rollback();
                }
            }
            finally
            {
                if (SqlTrans != null)
                {
                    SqlTrans.Dispose();
                    SqlTrans = null;
                }
                if (SqlConn != null)
                {
                    lock (connLock)
                    {
                        SqlConn.Close();
                    }
                    SqlConn.Dispose();
                    SqlConn = null;
                }
            }
        }

        /// <summary>
        /// Clear Database Connections
        /// </summary>
        public static void ClearAll()
        {
            try
            {
                // Errors from clearing the pools are swallowed.
                SqlConnection.ClearAllPools();
            }
            catch
            {}
        }
    }
}
