/*
 * Carries one log or audit row and derives display text from it: the status enum from its byte, a
 * return reference string, web-filtered message text, spaced enum names, and readable before and
 * after audit values looked up through X9Settings.
 */
using System;
using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Linq;

namespace MelsaRia.X9SQL.Query
{
	public class LogEntry
	{
		public Int64? LogID			{ get; set; }
		public Int64? ItemID		{ get; set; }
		public Int64? ReturnItemID	{ get; set; }
		public Int64? CreditItemID	{ get; set; }
		public Int32? UserID		{ get; set; }
		public Int32? ItemCategoryID{ get; set; }
		public String ItemCategoryName{ get; set; }
		public Int64? FileRef		{ get; set; }
		public EAuditType AuditType { get; set; }
		public String AuditBefore	{ get; set; }
		public String AuditAfter	{ get; set; }

		public Byte? ItemStatusID	{ get; set; }
		/// <summary>
		/// Casts the stored byte straight to EItemStatus, and gives null when no status was stored.
		/// </summary>
		public EItemStatus? ItemStatus
		{
			get
			{
				if (ItemStatusID == null)
					return null;
				else
					return (EItemStatus)ItemStatusID.Value;
			}
			set {}
		}

		public Int64? ReturnRef		{ get; set; }

		/// <summary>
		/// Empty string rather than null when ReturnRef is missing.
		/// </summary>
		public String RRN
		{
			get
			{
				String rrn = "";
				if (ReturnRef != null)
				{
					rrn = ReturnRef.ToString();
				}
				return rrn;
			}
			set {}
		}

		public String PayorSequenceNum { get; set; }
		public Int64? FileID		{ get; set; }
		public ELogType? LogType	{ get; set; }
		public DateTime LogDateTime	{ get; set; }
		public String Subject		{ get; set; }
		public String Message		{ get; set; }
		public String Benchmark		{ get; set; }
		public String TechyInfo		{ get; set; }
		public String UserName		{ get; set; }
		public String Computer		{ get; set; }
		public String Source		{ get; set; }

		public String MessageWeb
		{
			get { return Message.RemoveBadWebChars(); }
			internal set { }
		}
		public String TechyInfoWeb
		{
			get { return TechyInfo.RemoveBadWebChars(); }
			internal set { }
		}
		public String LogTypeText
		{
			// A null LogType converts to an empty string before the spacing extension runs.
			get { return LogType.ToString().InsertSpacesBeforeCaps(); }
			internal set { }
		}
		public String AuditTypeText
		{
			get { return AuditType.ToString().InsertSpacesBeforeCaps(); }
			internal set { }
		}
		/// <summary>
		/// Maps a raw audit value to a display name by AuditType, and for UpdateItem by which label
		/// the Message contains; a later matching check overwrites an earlier result. Any
		/// exception, such as one from a null Message, is swallowed. A null or empty mapping falls
		/// back to the raw value, so "5" with no match stays "5".
		/// </summary>
		private String AuditValueText(String inValue)
		{
			String ret = null;
			try
			{
				if (this.AuditType == EAuditType.UpdateQueue)
				{
					ret = X9Settings.GetItemCategoryFullName(inValue.ToInteger());
				}
				if (this.AuditType == EAuditType.UpdateSubQueue)
				{
					ret = X9Settings.AllItemStatuses.GetName(inValue.ToInteger());
				}
				if (this.AuditType == EAuditType.UpdateItem)
				{
					if (this.Message.Contains("Close Status"))
					{
						ret = X9Settings.AllCloseStatuses.GetName(inValue.ToInteger());
					}
					if (this.Message.Contains("Overdrawn Status"))
					{
						ret = X9Settings.AllOverdrawnStatuses.GetName(inValue.ToInteger());
					}
					if (this.Message.Contains("Duplicate"))
					{
						// Duplicate flags show "1" as On and "0" as Off; a null value shows as
						// Null/Off instead of falling back.
						if (inValue == "1")
						{
							ret = "On";
						}
						if (inValue == "0")
						{
							ret = "Off";
						}
						if (inValue == null)
						{
							ret = "Null/Off";
						}
					}
				}
			}
			catch
			{

			}

			if (String.IsNullOrEmpty(ret))
			{
				ret = inValue;
			}

			return ret;
		}
		public String AuditBeforeText
		{
			get { return this.AuditValueText(this.AuditBefore);}
			internal set { }
		}
		public String AuditAfterText
		{
			get { return this.AuditValueText(this.AuditAfter); }
			internal set { }
		}
	}
}
