/*
 * LINQ to SQL entity mapped to the _FileLoadLog table; each property's Column attribute gives its
 * SQL type, and every column except the key is nullable, so a load can record only the figures it
 * has.
 */
using System;
using System.Data.Linq.Mapping;

namespace MelsaRia.X9SQL
{
	/// <summary>
	/// One row of _FileLoadLog: the statistics of one file load (written by _FileLoadLog_INSERT).
	/// </summary>
	[Table(Name="dbo.[_FileLoadLog]")]
	public class _FileLoadLog
	{
		/// <summary>
		/// IsDbGenerated leaves the value to the identity column on insert, and LINQ to SQL reads
		/// the generated key back afterwards.
		/// </summary>
		[Column(DbType="BigInt NOT NULL IDENTITY", IsPrimaryKey=true, IsDbGenerated=true)]
		public long FileLoadLogID { get; set; }
		[Column(DbType="BigInt")]
		public long? FileID { get; set; }
		[Column(DbType="VarChar(400)")]
		public string FileName { get; set; }
		/// <summary>
		/// SmallDateTime keeps no seconds, so start and end times are rounded to the minute when
		/// stored.
		/// </summary>
		[Column(DbType="SmallDateTime")]
		public DateTime? StartDttm { get; set; }
		[Column(DbType="SmallDateTime")]
		public DateTime? EndDttm { get; set; }
		[Column(DbType="Int")]
		public int? OverallDuration { get; set; }
		[Column(DbType="Int")]
		public int? ParseDuration { get; set; }
		[Column(DbType="Int")]
		public int? SaveDuration { get; set; }
		[Column(DbType="Int")]
		public int? FileRecordCount { get; set; }
		[Column(DbType="Int")]
		public int? RecordsSaved { get; set; }
		[Column(DbType="Int")]
		public int? RecordsSavedPerSecond { get; set; }
		[Column(DbType="Int")]
		public int? ItemsSaved { get; set; }
		[Column(DbType="Int")]
		public int? ItemsSavedPerSecond { get; set; }
		[Column(DbType="Int")]
		public int? NumOpsThisInstance { get; set; }
		[Column(DbType="VarChar(50)")]
		public string Result { get; set; }
		[Column(DbType="VarChar(4000)")]
		public string ErrorMessage { get; set; }
		[Column(DbType="Int")]
		public int? DuplicateCount { get; set; }
		[Column(DbType="Int")]
		public int? DupImageCount { get; set; }
	}
}
