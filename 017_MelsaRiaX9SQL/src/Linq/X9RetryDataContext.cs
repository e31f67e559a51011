/*
 * The retry loop is shared by all four mapped database calls. Each call looks up its own mapping,
 * then hands ExecuteMethodCall to WithRetry. A busy error is retried after a sleep until
 * NumberOfTries calls have been made, and any other error propagates at once.
 */
using System;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.Reflection;
using System.Threading;

namespace MelsaRia.X9SQL.Linq
{
	/// <summary>
	/// The X9ImageClearing context with the bundle/cash-letter ID and suspect functions and
	/// procedures; each of these calls is tried again while the database reports itself busy
	/// (DbCommon.DatabaseIsBusy), up to NumberOfTries times.
	/// </summary>
	public class X9RetryDataContext : X9SQLDataContext
	{
		public int NumberOfTries { get; set; } = 10;
		public int WaitBetweenRetriesMs { get; set; } = 1000;

		public X9RetryDataContext(string connection) : base(connection) { }

		public X9RetryDataContext(System.Data.IDbConnection connection) : base(connection) { }

		/// <summary>
		/// With the defaults, at most 10 calls and 9 one-second sleeps are made; the busy error
		/// from the tenth call propagates.
		/// </summary>
		private T WithRetry<T>(Func<T> call)
		{
			for (int i = 1; ; i++)
			{
				try
				{
					return call();
				}
				catch (Exception ex) when (i < NumberOfTries && DbCommon.DatabaseIsBusy(ex))
				{
					Thread.Sleep(WaitBetweenRetriesMs);
				}
			}
		}

		[Function(Name="dbo.[_fnLastBundleIDFromYesterday]", IsComposable=true)]
		public long? _fnLastBundleIDFromYesterday()
		{
			// The method is captured outside the lambda because inside it the current method would
			// be the lambda, which has no Function mapping.
			var mi = (MethodInfo)MethodBase.GetCurrentMethod();
			return WithRetry(() => (long?)ExecuteMethodCall(this, mi).ReturnValue);
		}

		[Function(Name="dbo.[_fnLastCLIDFromYesterday]", IsComposable=true)]
		public long? _fnLastCLIDFromYesterday()
		{
			var mi = (MethodInfo)MethodBase.GetCurrentMethod();
			return WithRetry(() => (long?)ExecuteMethodCall(this, mi).ReturnValue);
		}

		/// <summary>
		/// Adds a suspect row for the item; Updated returns the number of rows stored.
		/// </summary>
		[Function(Name="dbo.[_ItemSuspect_INSERT]")]
		public int _ItemSuspect_INSERT(
			[Parameter(Name="ItemID", DbType="BigInt")] long? itemID,
			[Parameter(Name="ReturnItemID", DbType="BigInt")] long? returnItemID,
			[Parameter(Name="BundleID", DbType="BigInt")] long? bundleID,
			[Parameter(Name="CLID", DbType="BigInt")] long? cLID,
			[Parameter(Name="FileID", DbType="BigInt")] long? fileID,
			[Parameter(Name="ChannelID", DbType="Int")] int? channelID,
			[Parameter(Name="SuspectType", DbType="SmallInt")] short? suspectType,
			[Parameter(Name="SuspectStatus", DbType="SmallInt")] short? suspectStatus,
			[Parameter(Name="UserID", DbType="Int")] int? userID,
			[Parameter(Name="SuspectFields", DbType="VarChar(MAX)")] string suspectFields,
			[Parameter(Name="Updated", DbType="Int")] ref int? updated)
		{
			var mi = (MethodInfo)MethodBase.GetCurrentMethod();
			// A ref parameter cannot be used inside a lambda, so its value is copied to a local
			// first.
			int? u = updated;
			IExecuteResult result = WithRetry(() => ExecuteMethodCall(this, mi, itemID, returnItemID, bundleID, cLID, fileID, channelID, suspectType, suspectStatus, userID, suspectFields, u));
			// Index 10 is the eleventh mapped parameter, Updated, read back after the call.
			updated = (int?)result.GetParameterValue(10);
			// A null return value becomes 0.
			return (int)(result.ReturnValue ?? 0);
		}

		[Function(Name="dbo.[_ItemSuspect_UPDATE]")]
		public int _ItemSuspect_UPDATE(
			[Parameter(Name="ItemID", DbType="BigInt")] long? itemID,
			[Parameter(Name="ReturnItemID", DbType="BigInt")] long? returnItemID,
			[Parameter(Name="BundleID", DbType="BigInt")] long? bundleID,
			[Parameter(Name="CLID", DbType="BigInt")] long? cLID,
			[Parameter(Name="FileID", DbType="BigInt")] long? fileID,
			[Parameter(Name="SuspectType", DbType="SmallInt")] short? suspectType,
			[Parameter(Name="SuspectStatus", DbType="SmallInt")] short? suspectStatus,
			[Parameter(Name="UserID", DbType="Int")] int? userID)
		{
			var mi = (MethodInfo)MethodBase.GetCurrentMethod();
			IExecuteResult result = WithRetry(() => ExecuteMethodCall(this, mi, itemID, returnItemID, bundleID, cLID, fileID, suspectType, suspectStatus, userID));
			return (int)(result.ReturnValue ?? 0);
		}
	}
}
