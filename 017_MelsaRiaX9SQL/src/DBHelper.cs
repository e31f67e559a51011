/*
|
|  Summary:  Utility functions that access database info
|
*/

using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.Linq;
using System.Collections.Generic;

using MelsaRia.Internal.Extensions;


namespace MelsaRia.X9SQL
{
  //=========================================================
  public static class DBHelper
  {

    //=========================================================
    public static SqlDataReader GetReader( ConnectionInfo conn, string strSQL, CommandType eType, List<SqlParameter> arParams )
    {
      // A live transaction needs both the connection and the transaction; if either is missing the
      // command runs on its own connection through the retrying reader instead.
      if( conn.SqlTrans == null || conn.SqlConn == null )
      {
        // No live transaction.  Do it the old way
        return GetReader( conn.ConnectionString, strSQL, eType, arParams );
      }

      SqlConnection cn = conn.SqlConn;
      // Bound to the caller's connection so the command runs inside the caller's transaction
      // rather than a new one.
      SqlCommand cmd = new SqlCommand( strSQL, cn );
      cmd.CommandTimeout = 120;
      cmd.Transaction = conn.SqlTrans;    // Transaction on live connection

      SqlDataReader sqlDR = null;
      string strErrors = "";

      try
      {
        cmd.CommandType = eType;

        // A null list means the command takes no parameters.
        if( arParams != null )
        {
          foreach( SqlParameter pItem in arParams )
          {
            // This is the cleanest out of it.  We will not try to reuse any Parameter
            if( cmd.Parameters.Contains( pItem ) == false )
            {
              cmd.Parameters.Add( pItem );
            }
          }
        }

        // Open is called on the shared connection only when it is closed; an exception here is
        // caught below and rethrown with only its message.
        if( cn.State == ConnectionState.Closed )
        {
          cn.Open();
        }
        SqlOptions o = new SqlOptions( conn, new DBLogger() );
        sqlDR = cmd.ExecuteReaderWithRetry( o );
      }
      catch( Exception ex )
      {
        // Only the message survives; the original exception type and stack are dropped when it is
        // rethrown below.
        strErrors = "Exception in MelsaRia.X9SQL.Utils.GetDataReader.  DETAILS: " + ex.Message;
      }
      finally
      {
        // Clearing detaches the caller's SqlParameter objects so the same instances can be added
        // to another command later.
        cmd.Parameters.Clear();
        cmd.Dispose();
      }

      // The exception is thrown after finally so the command is always cleared and disposed first.
      if( strErrors != string.Empty )
      {
        throw new Exception( strErrors );
      }

      return sqlDR;
    }

    //=========================================================
    private static SqlDataReader GetReader( string strConn, string strSQL, CommandType eType, List<SqlParameter> arParams )
    {
      SqlConnection sqlConn = new SqlConnection( strConn );
      SqlCommand sqlCMD = new SqlCommand( strSQL, sqlConn );
      SqlDataReader sqlDR = null;

      try
      {
        // Up to 10 retries, 2000 ms apart, so a busy database can hold this call for about 20
        // seconds plus the command time before it fails.
        MelsaRia.X9SQL.Linq.RetryDBCommand rdbc = new MelsaRia.X9SQL.Linq.RetryDBCommand()
        {
          NumberOfRetries = 10,
          WaitBetweenRetriesMs = 2000,
        };

        DBLogger log = new DBLogger();
        rdbc.Log = log;

        // The reader comes from the retry helper; the connection and command made just above are
        // not passed to it.
        sqlDR = rdbc.GetReader( strConn, strSQL, eType, arParams );
      }
      catch( Exception ex )
      {
        throw new Exception( "Exception in MelsaRia.X9SQL.Utils.Utils.GetDataReader.  DETAILS: " + ex.Message );
      }

      return sqlDR;
    }

    //=========================================================
    // Return the ID passed back through the output parameter
    // Throws any exceptions, including from parsing int
    //
    //    strOutputParamName = The output params name in the sproc that we'll look for.  aka: @nID, or @nFeeID, or... 
    //
    // NOTE: the output parameter will automatically be added to colParams
    public static Int32 ExecuteStoredProc( string strConn, string strSPName, List<SqlParameter> colParams, string strOutputParamName )
    {
      // Stays -1 only if an exception leaves the method, and then the value is never returned.
      Int32 nRetval = -1;

      SqlConnection sqlConn = new SqlConnection( strConn );
      SqlCommand cmd = new SqlCommand( strSPName, sqlConn );
      cmd.CommandType = CommandType.StoredProcedure;
      cmd.CommandText = strSPName;
      SqlParameter sqlParam = new SqlParameter( strOutputParamName, SqlDbType.Int );
      sqlParam.Direction = ParameterDirection.Output;

      // The output parameter is appended to the caller's list, so reusing that list adds a second
      // copy with the same name.
      colParams.Add( sqlParam );

      foreach( SqlParameter sqlParamItem in colParams )
      {
        cmd.Parameters.Add( sqlParamItem );
      }

      try
      {
        sqlConn.Open();

        // Retry the command if it times out (like if the db is busy)
        cmd.ExecuteNonQueryWithRetry( DbCommon.GetOptions( strConn ) );

        // The cast throws if the procedure leaves the output parameter NULL, since a DBNull value
        // cannot be unboxed to int.
        nRetval = (int)cmd.Parameters[strOutputParamName].Value; 
      }
      finally
      {
        // The caller's parameters are cleared from the command so they can be attached to another
        // command; this cleanup also runs on an exception.
        cmd.Parameters.Clear();
        cmd.Dispose();
        sqlConn.Dispose();
      }

      return nRetval;
    }

    //=========================================================
    internal static SqlDataReader GetSqlDataReader(string strProcName, string strParamName, long nID, string strDBConn)
    {
      List<SqlParameter> arParams = new List<SqlParameter>(1);
      arParams.Add( new SqlParameter( strParamName, nID ) );

      SqlDataReader sqlDR = DBHelper.GetReader( strDBConn, strProcName, CommandType.StoredProcedure, arParams );
      // Clearing the local list after the call does not touch the parameters already handed to the
      // command.
      arParams.Clear();

      return sqlDR;
    }

    //=========================================================
    internal static SqlDataReader GetSqlDataReader( string strProcName, string strParamName, long nID, string strParamName2, int nOption, string strDBConn )
    {
      List<SqlParameter> arParams = new List<SqlParameter>( 2 );
      arParams.Add( new SqlParameter( strParamName, nID ) );
      arParams.Add( new SqlParameter( strParamName2, nOption ) );

      SqlDataReader sqlDR = DBHelper.GetReader( strDBConn, strProcName, CommandType.StoredProcedure, arParams );
      arParams.Clear();

      return sqlDR;
    }


    //=========================================================
    public static bool DatabaseIsBusy( Exception ex )
    {
      return DbCommon.DatabaseIsBusy( ex );
    }

    //=========================================================
    internal static void TraceSQL( string strConnection, string strRoot, string strSQL, EAuditType auditType, List<SqlParameter> inputParams )
    {
      // Tracing must never break the SQL call, so any logging failure is swallowed.
      try
      {
        if( MelsaRia.X9SQL.X9Settings.TraceSQL == true )
        {
          DBLogger log = new DBLogger();
          log.Subject = "SQL Statement";
          log.AuditType = auditType;

          System.Text.StringBuilder str = new System.Text.StringBuilder( strSQL );
          if( inputParams != null )
          {
            str.AppendFormat( "  **{0} PARAMETER VALUES**: ", inputParams.Count );
            foreach( SqlParameter p in inputParams )
            {
              // Parameter values are written to the log as plain text.
              str.AppendFormat( "{0}={1} ", p.ParameterName, p.Value );
            }
          }

          log.LogMessage( ELogType.Techy, strRoot, str.ToString() );
        }
      }
      catch( Exception ) { }
    }

    //=========================================================
    internal static void TraceSQLBenchmark( string strConnection, string root, string strSQL, EAuditType auditType, MelsaRia.Internal.Benchmark bench )
    {
      if( MelsaRia.X9SQL.X9Settings.TraceSQL == true )
      {
        DBLogger log = new DBLogger();
        log.AuditType = auditType;
        log.Subject = "SQL Statement";
        log.Benchmark = bench.Duration;

        // The log keeps only the first 100 characters and always adds "..." even to shorter
        // statements.
        string snip = strSQL.Left( 100 ) + "...";
        log.LogMessage( ELogType.Techy, "Completed " + root, snip );
      }
    }


    //============================= Linq
    public static X9SQLDataContext GetContext( ConnectionInfo conn )
    {
      if( conn == null ) { throw new Exception( "No connection" ); }
      // Either a live connection or a connection string is enough to get past this check.
      if( conn.SqlConn == null && string.IsNullOrEmpty( conn.ConnectionString ) ) { throw new Exception( "No SqlConnection and no connection string" ); }

      X9SQLDataContext dbc;
      // Outside a transaction the context opens its own connection from the string, so a SqlConn
      // alone gives no usable context here.
      if( !conn.InTransaction )
      {
        // No live transaction.  Do it the old way
        dbc = new X9SQLDataContext( conn.ConnectionString );
      }
      else
      {
        // Take connection, else take string
        if( conn.SqlTrans == null )
        {
          throw new Exception( "No SqlTransaction" );
        }

        // Inside a transaction the context must share the caller's connection and transaction, or
        // its commands would run outside that transaction.
        dbc = new X9SQLDataContext( conn.SqlConn );
        dbc.Transaction = conn.SqlTrans;
      }

      // Matches the 120-second timeout used for commands on a live transaction.
      dbc.CommandTimeout = 120;
      return dbc;
    }
  }
}
