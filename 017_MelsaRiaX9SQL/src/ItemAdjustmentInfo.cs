using System;
using System.Text;
using System.Data.SqlClient;
using MelsaRia.X9SQL;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
	/// <summary>
	/// Represents a Point-Of-Sales Item Adjustment.
	/// Represents an ItemAdjustment record in the X9 SQL Server schema.
	/// </summary>
	public class ItemAdjustmentInfo
	{
		#region Construtors
		/// <summary>
		/// A new adjustment starts as a batch adjustment with no redeposits and an empty item
		/// identifier.
		/// </summary>
		public ItemAdjustmentInfo()
		{
			this.ItemIdentifier = new ItemIdentifier();
			this.IsBatch = true;
			this.InvolvesRedeposits = false;
		}

		/// <summary>
		/// Copies the listed fields from another adjustment. ItemIdentifier is assigned by
		/// reference, so both objects share one identifier. AccountSubType, ProductCode,
		/// AvailableBalance, ManualHoldFound and ReturnStatus are not copied and keep their
		/// defaults.
		/// </summary>
		public ItemAdjustmentInfo(ItemAdjustmentInfo from)
		{
			ItemIdentifier = from.ItemIdentifier;
			FileID = from.FileID;
			UserID = from.UserID;
			ItemAdjustmentID = from.ItemAdjustmentID;
			IsDebit = from.IsDebit;
			IsBatch = from.IsBatch;
			IsPosted = from.IsPosted;
			Amount = from.Amount;
			MemberAccount = from.MemberAccount;
			AccountType = from.AccountType;
			ItemAccountID = from.ItemAccountID;
			AccountType = from.AccountType;
			GLAccount = from.GLAccount;
			CostCenter = from.CostCenter;
			AccessNumber = from.AccessNumber;
			AccountName = from.AccountName;
			PostingNote = from.PostingNote;
			ItemCategoryID = from.ItemCategoryID;
			RoutingNum = from.RoutingNum;
			ReturnRef = from.ReturnRef;
			ReturnReasonCode = from.ReturnReasonCode;
			OverdrawnStatus = from.OverdrawnStatus;
			AdjStatus = from.AdjStatus;
			AdjType = from.AdjType;
			Description = from.Description;
			ItemStatus = from.ItemStatus;
			TargetItemStatus = from.TargetItemStatus;
			TargetCloseStatus = from.TargetCloseStatus;
			InvolvesRedeposits = from.InvolvesRedeposits;
			IsPaperCapture = from.IsPaperCapture;
			PaperCaptureGenLetter = from.PaperCaptureGenLetter;
			BankName = from.BankName;
			CheckNum = from.CheckNum;
			CheckAccountNum = from.CheckAccountNum;
			SequenceNum = from.SequenceNum;
			DepositDate = from.DepositDate;
			FeeAmount = from.FeeAmount;
			LastSplitCategoryID = from.LastSplitCategoryID;
		}
		#endregion

		#region Public Members
		/// <summary>
		/// Identifies an item.
		/// </summary>
		public ItemIdentifier ItemIdentifier { get; set; }
		/// <summary>
		/// Identifies a file record.
		/// </summary>
		public long? FileID { get; set; }
		/// <summary>
		/// Identifies a user.
		/// </summary>
		public int? UserID { get; internal set; }
		/// <summary>
		/// Identifies record in database.
		/// </summary>
		public long? ItemAdjustmentID { get; set; }
		/// <summary>
		/// Identifies an account referenced by this item.
		/// </summary>
		public long? ItemAccountID { get; set; }
		/// <summary>
		/// Adjustments are of 2 types: "Debit (or) Credit".
		/// </summary>
		public bool IsDebit { get; set; }
	
		/// <summary>
		/// Defaults to true in the parameterless constructor.
		/// </summary>
		public bool IsBatch { get; set; }
		/// <summary>
		/// Flag indicating posting and history updates have occurred for this adjustment.
		/// If this flag is false, it means that the adjustments was saved but not posted.
		/// It is possible to post a single adjustment or all adjustments in a batched file.
		/// If flag is NULL, represents an original credit item, that should not be posted.
		/// </summary>
		public bool? IsPosted { get; set; }

		public string AccountName { get; set; }
		public decimal Amount { get; set; }
		public string MemberAccount { get; set; }
		public string AccountType { get; set; }
		public string AccountSubType { get; set; }
		public string GLAccount { get; set; }
		public string CostCenter { get; set; }
		public string AccessNumber { get; set; }
		public string PostingNote { get; set; }
		public int? ItemCategoryID { get; set; }
		public string RoutingNum { get; set; }
		public long? ReturnRef { get; set; }
		/// <summary>
		/// Amount from the account as of the last time history was updated by the application. This represents the "Available Balance" amount that is displayed on ATMs and Point-Of-Sales terminals.
		/// </summary>
		public decimal? AvailableBalance { get; set; }
		/// <summary>
		/// The return reference as text, or an empty string when ReturnRef is null.
		/// </summary>
		public string RRN
		{
			get
			{
				string rrn = "";
				if (this.ReturnRef != null)
					rrn = this.ReturnRef.ToString();
				return rrn;
			}
		}
		public char? ReturnReasonCode { get; set; }
		public EOverdrawnStatus? OverdrawnStatus { get; set; }
		public EItemAdjustmentStatus AdjStatus { get; set; }
		public EItemAdjustmentType AdjType { get; set; }
		public string Description { get; set; }
		public EItemStatus? ItemStatus { get; set; }
		public EItemStatus? TargetItemStatus { get; set; }
		public ECloseStatus? TargetCloseStatus { get; set; }
		public bool InvolvesRedeposits { get; set; }
		public string ProductCode { get; set; }
		
		public bool? IsPaperCapture { get; set; }

		public bool? PaperCaptureGenLetter { get; set; }

		/// <summary>
		/// Converts ProductCode through the ToInteger extension. ProductCode is never set by either
		/// constructor, so it must be set before this is read.
		/// </summary>
		public int ProductCodeAsInt
		{
			get { return this.ProductCode.ToInteger(); }
		}

		public string BankName { get; set; }

		public string CheckNum { get; set; }

		public string CheckAccountNum { get; set; }

		public string SequenceNum { get; set; }

		public DateTime? DepositDate { get; set; }

		public decimal? FeeAmount { get; set; }

		public bool? ManualHoldFound { get; set; }

		public EReturnClearingStatus? ReturnStatus { get; set; }

		public int? LastSplitCategoryID { get; set; }

		/// <summary>
		/// Builds a debug string with no separators between entries, so each value runs straight
		/// into the next label. ItemIdentifier must not be null, or this throws.
		/// </summary>
		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();

			sb.AppendFormat("ReturnItemID:{0}", ItemIdentifier.ReturnItemIDAsNeg1);
			sb.AppendFormat("FileID:{0}", FileID);
			sb.AppendFormat("UserID:{0}", UserID);
			sb.AppendFormat("ItemAdjustmentID:{0}", ItemAdjustmentID);
			sb.AppendFormat("IsDebit:{0}", IsDebit);
			sb.AppendFormat("IsBatch:{0}", IsBatch);
			sb.AppendFormat("IsPosted:{0}", IsPosted);
			sb.AppendFormat("Amount:{0}", Amount);
			sb.AppendFormat("MemberAccount:{0}", MemberAccount);
			sb.AppendFormat("AccountType:{0}", AccountType);
			sb.AppendFormat("ItemAccountID:{0}", ItemAccountID);
			sb.AppendFormat("AccountType:{0}", AccountType);
			sb.AppendFormat("GLAccount:{0}", GLAccount);
			sb.AppendFormat("CostCenter:{0}", CostCenter);
			sb.AppendFormat("AccessNumber:{0}", AccessNumber);
			sb.AppendFormat("AccountName:{0}", AccountName);
			sb.AppendFormat("PostingNote:{0}", PostingNote);
			sb.AppendFormat("ItemCategoryID:{0}", ItemCategoryID);
			sb.AppendFormat("RoutingNum:{0}", RoutingNum);
			sb.AppendFormat("ReturnRef:{0}", ReturnRef);
			sb.AppendFormat("ReturnReasonCode:{0}", ReturnReasonCode);
			sb.AppendFormat("OverdrawnStatus:{0}", OverdrawnStatus);
			sb.AppendFormat("AdjStatus:{0}", AdjStatus);
			sb.AppendFormat("AdjType:{0}", AdjType);
			sb.AppendFormat("Description:{0}", Description);
			sb.AppendFormat("ItemStatus:{0}", ItemStatus);
			sb.AppendFormat("TargetItemStatus:{0}", TargetItemStatus);
			sb.AppendFormat("TargetCloseStatus:{0}", TargetCloseStatus);
			sb.AppendFormat("InvolvesRedeposits:{0}", InvolvesRedeposits);
			sb.AppendFormat("IsPaperCapture:{0}", IsPaperCapture);
			sb.AppendFormat("PaperCaptureGenLetter:{0}", PaperCaptureGenLetter);
			sb.AppendFormat("BankName:{0}", BankName);
			sb.AppendFormat("CheckNum:{0}", CheckNum);
			sb.AppendFormat("CheckAccountNum:{0}", CheckAccountNum);
			sb.AppendFormat("SequenceNum:{0}", SequenceNum);
			sb.AppendFormat("DepositDate:{0}", DepositDate);
			sb.AppendFormat("FeeAmount:{0}", FeeAmount);
			sb.AppendFormat("LastSplitCategoryID:{0}", LastSplitCategoryID);

			return sb.ToString();
		}
		#endregion
	}

	/// <summary>
	/// Filter for searching adjustments. Each null member places no restriction on that field.
	/// </summary>
	public class ItemAdjustmentCriteria
	{
		public long? ItemAdjustmentID { get; set; }
		public EItemAdjustmentStatus? AdjStatus { get; set; }
		public EItemAdjustmentType? AdjType { get; set; }
		public bool? IsDebit { get; set; }
		public bool? IsBatch { get; set; }
		public long? FileID { get; set; }
		public ItemIdentifier ItemIdentifier { get; set; }
		public ItemAdjustmentCriteria() { }
	}//end: class
}//end: namespace
