using System;
using AmpVerifer.Interfaces;
using ElroRia.Data;
using ElroRia.Data.Models;

namespace MelsaRia.X9SQL
{
	/// <summary>
	/// The X9SQL activity log (DBLogger) offered to the ElroRia image analysis and log monitor as
	/// their logger. ElroRia audit types are logged as the X9SQL audit type of the same name
	/// (General when there is none); the ElroRia batch and item ids go into the message.
	/// </summary>
	public class AMCLogger : DBLogger, IElroRiaLogger
	{
		public AMCLogger() { }

		public AMCLogger(string _Subject) : base(_Subject) { }

		public long? BatchId { get; set; }

		public double BenchmarkMs { get; set; }

		private static EAuditType ToAuditType(AuditType audit)
		{
			EAuditType t;
			return Enum.TryParse(audit.ToString(), out t) ? t : EAuditType.General;
		}

		private string WithIds(long? itemId, string message)
		{
			string ids = (BatchId.HasValue ? "Batch " + BatchId + " " : "") + (itemId.HasValue ? "Item " + itemId + " " : "");
			return ids.Length == 0 ? message : ids + "- " + message;
		}

		public void LogInformationMessage(Item _Item, AuditType _AuditType, string _Message)
		{
			AuditType = ToAuditType(_AuditType);
			LogInformationMessage(WithIds(_Item == null ? (long?)null : _Item.Id, _Message));
		}

		public void LogErrorMessage(Exception ex, long? _ItemId, AuditType _AuditType, string _Message)
		{
			AuditType = ToAuditType(_AuditType);
			LogErrorMessage(ex, WithIds(_ItemId, _Message));
		}

		public void LogErrorMessage(long? _ItemId, AuditType _AuditType, string _Message)
		{
			AuditType = ToAuditType(_AuditType);
			LogErrorMessage(WithIds(_ItemId, _Message));
		}

		public void LogErrorMessage(Exception ex, AuditType audit, string _MoreMessage)
		{
			AuditType = ToAuditType(audit);
			LogErrorMessage(ex, WithIds(null, _MoreMessage));
		}

		private void Take(LogMessage msg)
		{
			if (!string.IsNullOrEmpty(msg.Subject)) Subject = msg.Subject;
			if (!string.IsNullOrEmpty(msg.Benchmark)) Benchmark = msg.Benchmark;
			if (!string.IsNullOrEmpty(msg.TechyInfo)) TechyInfo = msg.TechyInfo;
		}

		public void LogInformationMessage(LogMessage msg) { Take(msg); LogInformationMessage(msg.Message); }

		public void LogWarningMessage(LogMessage msg) { Take(msg); LogWarningMessage(msg.Message); }

		public void LogErrorMessage(LogMessage msg) { Take(msg); LogErrorMessage(msg.Message); }

		public void LogErrorMessage(Exception ex, LogMessage msg) { Take(msg); LogErrorMessage(ex, msg.Message); }
	}
}
