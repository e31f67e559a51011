/*
 * Shared base for the query classes. It holds connection and query options and builds data
 * contexts with the configured command timeout. It copies query rows into lists, skipping rows
 * before QueryOptions.ProcStart, and writes SQL traces only when tracing is enabled both on the
 * options and in X9Settings. It also decides which requested fields a SELECT includes.
 * QueryOptions and Conn are created lazily by GetDataContext, GetRetryDataContext and CopyResults,
 * so subclasses normally call GetDataContext first.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Linq;
using MelsaRia.X9SQL.Query;

namespace MelsaRia.X9SQL.Query
{
	internal abstract class BaseQuery<T, FieldTagT>
	{
		protected SQLHelper m_SQL = new SQLHelper();
		protected abstract bool IsGrouped { get; }
		protected abstract bool IsDistinct { get; }
		public QueryOptions QueryOptions { get; set; }

		public delegate List<T> CopyResultsDelegate(IEnumerable<T> fromlist);
		public List<FieldTagT> Fields { get; set; }
		protected List<FieldTagT> InternalFields {get;set;}
		/// <summary>
		/// Setting creates the ConnectionInfo when absent; reading dereferences Conn directly, so
		/// Conn must already exist.
		/// </summary>
		public String ConnectionString
		{
			get{return Conn.ConnectionString;}
			set
			{
				if( Conn == null ) Conn = new ConnectionInfo();
				Conn.ConnectionString = value;
			}
		}
		public ConnectionInfo Conn
		{ get; set; }

		/// <summary>
		/// Grouped subclasses must override this and GetNumDistinctItems; the base throws for
		/// grouped queries and returns null otherwise.
		/// </summary>
		protected virtual Int32? GetNumItems( T row )
		{
			if( IsGrouped == true )
				throw new Exception( "Must override GetNumItems." );

			return null;
		}

		protected virtual Int32? GetNumDistinctItems( T row )
		{
			if( IsGrouped == true )
				throw new Exception( "Must override GetNumDistinctItems." );

			return null;
		}

		protected List<T> CopyResults( IEnumerable<T> fromlist )
		{
			var result = new List<T>();

			var query = this.QueryOptions;
			if( query == null )
			{
				query = new QueryOptions();
				this.QueryOptions = query;
			}

			if( Conn == null )
				Conn = new ConnectionInfo() ;

			// i counts rows from 1, and a row is kept once i reaches ProcStart: with ProcStart 3
			// the first two rows are skipped, and with ProcStart 0 or 1 every row is kept.
			var i = 0;
			foreach( var row in fromlist )
			{
				// Each grouped row must have matching distinct and total item counts; a mismatch
				// aborts the whole copy with an exception.
				if( IsGrouped == true )
				{
					var count = GetNumDistinctItems( row );
					var count2 = GetNumItems( row );

					if( count != count2 )
						throw new Exception( "Too many data rows were returned." );
				}

				i++;

				if( i >= query.ProcStart )
				{
					result.Add( row );
				}
			}
			return result;
		}

		/// <summary>
		/// Returns the first row, or default(T) (null for classes) when the sequence is empty,
		/// without reading further rows.
		/// </summary>
		protected T CopyFirstResult(IEnumerable<T> fromlist)
		{
			T t = default(T);
			foreach ( var val in fromlist )
			{
				t = val;
				break;
			}
			return t;
		}

		/// <summary>
		/// Numbers arguments by position: (5, "x") gives "PARAMS: {0}=5, {1}=x". An empty array
		/// gives an empty string, and null gives null.
		/// </summary>
		protected String parameterText(params object[] parameters)
		{
			if ( parameters == null )
			{
				return null;
			}

			StringBuilder t = new StringBuilder();
			int i = 0;
			foreach( object x in parameters )
			{
				if( t.Length == 0 )
				{
					t.Append( "PARAMS: " );
				}
				else
				{
					t.Append(", ");
				}
				t.AppendFormat("{{{0}}}={1}", i, x);
				i = i + 1;
			}

			return t.ToString();
		}

		protected void TraceSQL( String strRoot, String strSQL, params object[] parameters )
		{
			// QueryOptions is read without a null check, so a context must have been created, or
			// the options set, before tracing.
			if( QueryOptions.AllowTrace == true )
			{
				if( X9Settings.TraceSQL == true )
				{
					DBHelper.TraceSQL( ConnectionString, "Query"+strRoot, strSQL + " " + parameterText( parameters), QueryOptions.AuditType, null );
				}
			}
		}

		protected void TraceSQLBenchmark( String strRoot, String strSQL, Internal.Benchmark bench, params object[] parameters )
		{
			if( QueryOptions.AllowTrace == true )
			{
				if( X9Settings.TraceSQL == true )
				{
					DBHelper.TraceSQLBenchmark( ConnectionString, "Query" + strRoot, strSQL + " " + parameterText( parameters), QueryOptions.AuditType, bench );
				}
			}
		}

		protected X9SQLDataContext GetDataContext( String strConnection )
		{
			var query = this.QueryOptions;
			if( query == null )
			{
				query = new QueryOptions();
				this.QueryOptions = query;
			}

			X9SQLDataContext context = new X9SQLDataContext( strConnection );
			context.CommandTimeout = query.CommandTimeout;
			return context;
		}

		protected X9RetryDataContext GetRetryDataContext( String strConnection )
		{
			var query = this.QueryOptions;
			if( query == null )
			{
				query = new QueryOptions();
				this.QueryOptions = query;
			}

			X9RetryDataContext context = new X9RetryDataContext( strConnection );
			context.CommandTimeout = query.CommandTimeout;
			return context;
		}

		protected SqlParameter GetSqlParameter(String param, Int64? value)
		{
			SqlParameter sqlParameter = new SqlParameter(param, System.Data.SqlDbType.BigInt);
			sqlParameter.IsNullable = true;
			// A null value is sent as DBNull so the BigInt parameter carries SQL NULL.
			if (value == null)
			{
				sqlParameter.Value = System.DBNull.Value;
			}
			else
			{
				sqlParameter.Value = value;
			}
			return sqlParameter;
		}

		/// <summary>
		/// Used during a SELECT to determine whether a specific column (field) should be included.
		/// All fields are included when no fields were requested.
		/// </summary>
		protected bool IncludeSelectField(FieldTagT field)
		{
			if( this.Fields == null ) return true;
			if( this.Fields.Count <= 0 ) return true;
			// InternalFields only matters once Fields is non-empty; with Fields empty, everything
			// is included regardless.
			return this.Fields.Contains(field) || ( this.InternalFields != null && this.InternalFields.Contains(field) );
		}

		/// <summary>
		/// Used when several fields share the same sub select; returns true when any of the given
		/// fields is among the requested or internal fields.
		/// </summary>
		protected bool IncludeSelectFields(List<FieldTagT> fields)
		{
			if( this.Fields == null ) return true;
			if( this.Fields.Count <= 0 ) return true;

			// When Fields is non-empty, an empty fields list returns false.
			foreach( var field in fields )
			{
				if( this.Fields.Contains(field) || ( this.InternalFields != null && this.InternalFields.Contains(field) ) )
					return true;
			}

			return false;
		}
	}
}
