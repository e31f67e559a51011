/*
 * Maps a database to LINQ to SQL through attributes. Each table property hands out the context's
 * Table<T> for one entity class, so queries written against it are turned into SQL and the
 * entities they return are change-tracked by this context. The function and procedure wrappers all
 * go through ExecuteMethodCall. It reads the FunctionAttribute and ParameterAttribute on the
 * calling method to build the database call. Every constructor without a mapping argument uses the
 * one static AttributeMappingSource.
 */
namespace MelsaRia.X9SQL
{
	using System.Data.Linq;
	using System.Data.Linq.Mapping;
	using System.Data;
	using System.Reflection;
	using System.Linq.Expressions;
	using System;

	/// <summary>
	/// DatabaseAttribute gives the database name LINQ to SQL falls back on when the connection does
	/// not name one, and the name CreateDatabase would use.
	/// </summary>
	[global::System.Data.Linq.Mapping.DatabaseAttribute(Name="X9ImageClearing")]
	public class X9SQLDataContext : System.Data.Linq.DataContext
	{
		
		/// <summary>
		/// Static, so every context built by the constructors without a mapping argument shares one
		/// mapping source and the attribute mapping is read in one place rather than per instance.
		/// </summary>
		private static System.Data.Linq.Mapping.MappingSource mappingSource = new AttributeMappingSource();

		/// <summary>
		/// Takes its connection string from the project settings, so pointing this constructor at
		/// another database means changing that setting, not code.
		/// </summary>
		public X9SQLDataContext() : 
				base(global::MelsaRia.X9SQL.Properties.Settings.Default.X9ImageClearingConnectionString2, mappingSource)
		{
		}
		
		/// <summary>
		/// DataContext accepts either a connection string or a database file path here.
		/// </summary>
		public X9SQLDataContext(string connection) : 
				base(connection, mappingSource)
		{
		}
		
		/// <summary>
		/// Uses a connection the caller already holds, so this context can share it with other data
		/// access code.
		/// </summary>
		public X9SQLDataContext(System.Data.IDbConnection connection) : 
				base(connection, mappingSource)
		{
		}
		
		/// <summary>
		/// Overloads that take a MappingSource replace the static attribute mapping, for example
		/// with an XmlMappingSource.
		/// </summary>
		public X9SQLDataContext(string connection, System.Data.Linq.Mapping.MappingSource mappingSource) : 
				base(connection, mappingSource)
		{
		}
		
		public X9SQLDataContext(System.Data.IDbConnection connection, System.Data.Linq.Mapping.MappingSource mappingSource) : 
				base(connection, mappingSource)
		{
		}
		
		/// <summary>
		/// GetTable returns the same Table&lt;T&gt; for a given entity type on every call to this
		/// context, so reading the property repeatedly is cheap; queries built from it run only
		/// when enumerated.
		/// </summary>
		public System.Data.Linq.Table<_X937_20_Bundle> _X937_20_Bundles
		{
			get
			{
				return this.GetTable<_X937_20_Bundle>();
			}
		}
		
		public System.Data.Linq.Table<_X937_28_AddendumC> _X937_28_AddendumCs
		{
			get
			{
				return this.GetTable<_X937_28_AddendumC>();
			}
		}
		
		public System.Data.Linq.Table<_X937_32_ReturnAddendumA> _X937_32_ReturnAddendumAs
		{
			get
			{
				return this.GetTable<_X937_32_ReturnAddendumA>();
			}
		}
		
		public System.Data.Linq.Table<_X937_01_File> _X937_01_Files
		{
			get
			{
				return this.GetTable<_X937_01_File>();
			}
		}
		
		public System.Data.Linq.Table<_Channel> _Channels
		{
			get
			{
				return this.GetTable<_Channel>();
			}
		}
		
		public System.Data.Linq.Table<_X937_25_Item> _X937_25_Items
		{
			get
			{
				return this.GetTable<_X937_25_Item>();
			}
		}
		
		public System.Data.Linq.Table<_FileLoadLog> _FileLoadLogs
		{
			get
			{
				return this.GetTable<_FileLoadLog>();
			}
		}
		
		public System.Data.Linq.Table<_ItemSummary> _ItemSummaries
		{
			get
			{
				return this.GetTable<_ItemSummary>();
			}
		}
		
		public System.Data.Linq.Table<_X937_35_ReturnAddendumD> _X937_35_ReturnAddendumDs
		{
			get
			{
				return this.GetTable<_X937_35_ReturnAddendumD>();
			}
		}
		
		public System.Data.Linq.Table<_X937_10_CashLetter> _X937_10_CashLetters
		{
			get
			{
				return this.GetTable<_X937_10_CashLetter>();
			}
		}
		
		public System.Data.Linq.Table<_X937_26_AddendumA> _X937_26_AddendumAs
		{
			get
			{
				return this.GetTable<_X937_26_AddendumA>();
			}
		}
		
		/// <summary>
		/// IsComposable marks a scalar SQL function. Inside a LINQ query the call is translated
		/// into the SQL text; called directly it makes its own round trip. A null argument is sent
		/// as SQL NULL.
		/// </summary>
		[global::System.Data.Linq.Mapping.FunctionAttribute(Name="dbo.[_fnDateOnly]", IsComposable=true)]
		public System.Nullable<System.DateTime> _fnDateOnly([global::System.Data.Linq.Mapping.ParameterAttribute(Name="SmallDateTime", DbType="SmallDateTime")] System.Nullable<System.DateTime> smallDateTime)
		{
			// GetCurrentMethod gives ExecuteMethodCall this method's MethodInfo, whose attributes
			// supply the SQL name and parameter types; ReturnValue is then cast to the declared
			// return type.
			return ((System.Nullable<System.DateTime>)(this.ExecuteMethodCall(this, ((MethodInfo)(MethodInfo.GetCurrentMethod())), smallDateTime).ReturnValue));
		}
		
		[global::System.Data.Linq.Mapping.FunctionAttribute(Name="dbo.[_fnReturnRoutingNum]", IsComposable=true)]
		public string _fnReturnRoutingNum([global::System.Data.Linq.Mapping.ParameterAttribute(Name="R20ReturnRoutingNum", DbType="VarChar(9)")] string r20ReturnRoutingNum, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="R25BOFDIndicator", DbType="VarChar(9)")] string r25BOFDIndicator, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="R20InstRoutingNum", DbType="VarChar(9)")] string r20InstRoutingNum, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="R26BOFDRoutingNum", DbType="VarChar(9)")] string r26BOFDRoutingNum, [global::System.Data.Linq.Mapping.ParameterAttribute(Name="ManualRoutingNum", DbType="VarChar(9)")] string manualRoutingNum)
		{
			// Arguments are bound by position, so their order here must match the order of the
			// parameters declared on the SQL function.
			return ((string)(this.ExecuteMethodCall(this, ((MethodInfo)(MethodInfo.GetCurrentMethod())), r20ReturnRoutingNum, r25BOFDIndicator, r20InstRoutingNum, r26BOFDRoutingNum, manualRoutingNum).ReturnValue));
		}
		
		[global::System.Data.Linq.Mapping.FunctionAttribute(Name="dbo.[_fnLastItemIDFromYesterday]", IsComposable=true)]
		public System.Nullable<long> _fnLastItemIDFromYesterday()
		{
			// With no arguments, only the MethodInfo is passed; a SQL NULL result comes back as a
			// null long?.
			return ((System.Nullable<long>)(this.ExecuteMethodCall(this, ((MethodInfo)(MethodInfo.GetCurrentMethod()))).ReturnValue));
		}
		
		/// <summary>
		/// Not composable, so it runs as a stored procedure. The ISingleResult maps each row to
		/// _X937_01_File_Retrieve_ByFKResult and can be enumerated only once.
		/// </summary>
		[global::System.Data.Linq.Mapping.FunctionAttribute(Name="dbo.[_X937_01_File_Retrieve_ByFK]")]
		public ISingleResult<_X937_01_File_Retrieve_ByFKResult> _X937_01_File_Retrieve_ByFK([global::System.Data.Linq.Mapping.ParameterAttribute(Name="FileID", DbType="BigInt")] System.Nullable<long> fileID)
		{
			return ((ISingleResult<_X937_01_File_Retrieve_ByFKResult>)(this.ExecuteMethodCall(this, ((MethodInfo)(MethodInfo.GetCurrentMethod())), fileID).ReturnValue));
		}
		
		[global::System.Data.Linq.Mapping.FunctionAttribute(Name="dbo.[_FindItemByPickListRef]")]
		public int _FindItemByPickListRef([global::System.Data.Linq.Mapping.ParameterAttribute(DbType="BigInt")] System.Nullable<long> nFileRef, [global::System.Data.Linq.Mapping.ParameterAttribute(DbType="BigInt")] System.Nullable<long> nPickListRef, [global::System.Data.Linq.Mapping.ParameterAttribute(DbType="BigInt")] ref System.Nullable<long> nItemID, [global::System.Data.Linq.Mapping.ParameterAttribute(DbType="BigInt")] ref System.Nullable<long> nReturnItemID, [global::System.Data.Linq.Mapping.ParameterAttribute(DbType="BigInt")] ref System.Nullable<long> nBundleID, [global::System.Data.Linq.Mapping.ParameterAttribute(DbType="BigInt")] ref System.Nullable<long> nCLID, [global::System.Data.Linq.Mapping.ParameterAttribute(DbType="Int")] ref System.Nullable<int> nChannelID, [global::System.Data.Linq.Mapping.ParameterAttribute(DbType="BigInt")] ref System.Nullable<long> nFileID, [global::System.Data.Linq.Mapping.ParameterAttribute(DbType="Int")] ref System.Nullable<int> nErr)
		{
			// The ref values go in as inputs. Output values come back through GetParameterValue,
			// indexed from zero across all parameters: nFileRef is 0 and nPickListRef is 1, so
			// nItemID is 2 and nErr is 8. Reordering the parameters without renumbering these
			// reads would put outputs into the wrong variables.
			IExecuteResult result = this.ExecuteMethodCall(this, ((MethodInfo)(MethodInfo.GetCurrentMethod())), nFileRef, nPickListRef, nItemID, nReturnItemID, nBundleID, nCLID, nChannelID, nFileID, nErr);
			nItemID = ((System.Nullable<long>)(result.GetParameterValue(2)));
			nReturnItemID = ((System.Nullable<long>)(result.GetParameterValue(3)));
			nBundleID = ((System.Nullable<long>)(result.GetParameterValue(4)));
			nCLID = ((System.Nullable<long>)(result.GetParameterValue(5)));
			nChannelID = ((System.Nullable<int>)(result.GetParameterValue(6)));
			nFileID = ((System.Nullable<long>)(result.GetParameterValue(7)));
			nErr = ((System.Nullable<int>)(result.GetParameterValue(8)));
			// ReturnValue is the procedure's integer return code, kept apart from the error value
			// read into nErr.
			return ((int)(result.ReturnValue));
		}
	}
}
