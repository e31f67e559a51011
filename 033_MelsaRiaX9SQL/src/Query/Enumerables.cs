/*
 * Lists the choices a query in this namespace can name: field comparison methods, field data
 * types, sort order, item-detail and log-entry fields, and row-selection modes. Every enum numbers
 * its members from zero in declaration order. Inserting a member anywhere except at the end
 * therefore changes the value of each later member. Only EFieldDataType is internal; the rest are
 * public.
 */
using System;
using System.Xml.Serialization;
using MelsaRia.Tools;

namespace MelsaRia.X9SQL.Query
{
	/// <summary>
	/// Four members only test for presence, the null and null-or-empty checks. Full is 0, so a
	/// default-initialized value selects it.
	/// </summary>
	[Serializable]
	public enum EFieldCompareMethod
	{
		Full,
		Left,
		Right,
		Numeric,
		IsNotNull,
		IsNull,
		IsNotNullOrEmpty,
		IsNullOrEmpty,
		Date,
		Like,
	};

	/// <summary>
	/// Internal, so it is visible only inside its assembly; String is 0 and Number is 3.
	/// </summary>
	[Serializable]
	internal enum EFieldDataType
	{
		String,
		Bool,
		Date,
		Number
	};

	/// <summary>
	/// NoOrder is 0 and so is the default. Priority, at 3, comes after the two sort directions.
	/// </summary>
	[Serializable]
	public enum EFieldOrder
	{
		NoOrder,
		Ascending,
		Descending,
		Priority
	};

	/// <summary>
	/// Holds 147 members, from FileID at 0 to IsIncoming at 146.
	/// </summary>
	[Serializable]
	public enum EItemDetailField
	{
		FileID,
		CLID,
		BundleID,
		ItemID,
		ReturnItemID,
		CreditItemID,
		PickListRef,
		ItemStatus,
		BusinessDate,
		SequenceNum,
		RoutingNum,
		OnUs,
		AuxOnUs,
		AccountNum,
		CheckNum,
		ItemAmount,
		BundleAmount,
		CashLetterAmount,
		CashLetterBusinessDate,
		FileAmount,
		PayorRoutingNum,
		PayorBusinessDate,
		PayorSequenceNum,
		FRBRoutingNum,
		FRBBusinessDate,
		FRBSequenceNum,
		BOFDRoutingNum,
		BOFDSequenceNum,
		BOFDDepositAccount,
		BOFDBusinessDate,
		ECERoutingNum,
		ECEInstitutionRoutingNum,
		OriginRoutingNum,
		IngestedAsDuplicate,
		DuplicateItemDetected,
		DuplicateItemMarkedForReturn,
		DuplicateItemReturned,
		ItemMarkedForReturn,
		ItemReturned,
		IsInvalidMarkedForReturn,
		IngestedItemStatus,
		VendorIdentifier,
		IsProcessing,
		FileReleased,
		ChannelID,
		ChannelShortName,
		DuplicateSuspectStatus,
		MicrSuspectStatus,
		AmountSuspectStatus,
		IqaSuspectStatus,
		BofdSuspectStatus,
		UserID,
		UserName,
		AuditUserID,
		AuditUserName,
		ItemCategoryID,
		ReturnReason,
		ReturnRef,
		ReviewOrder,
		ReservedUserID,
		ReservedUserName,
		IsReserved,
		IsActive,
		RoutingRule,
		RoutingStatus,
		ItemAdjustmentStatus,
		ItemChannelID,
		ItemChannelShortName,
		FileRef,
		MatchType,
		MatchAccountNumber,
		NumAccounts,
		IsClosed,
		NumLetters,
		NumPostingNotes,
		LastUpdated,
		CloseStatus,
		LetterType,
		LetterStatus,
		LetterSubmitDateTime,
		LetterPrepDateTime,
		LetterPrintDateTime,
		OverdrawnStatus,
		DuplicateItemID,
		X9BundleID,
		X9CashLetterID,
		OriginalItemCategoryID,
		PreviousItemCategoryID,
		ReturnStatus,
		FileExists,
		FlagForDeletion,
		FileExported,
		ImagesExported,
		HasImageInFile,
		IsTheDuplicate,
		IsMicrDuplicate,
		IsImageDuplicate,
		ReturnError,
		ReturnReasonChar,
		ReturnRoutingNum,
		IsManualReturnRoutingNum,
		LastUpdatedDateTime,
		FileURL,
		FileName,
		BOFDDepAccountNum,
		PayorAddendumCID,
		IsSplitPaymentSuspect,
		MemberName,
		CheckDate,
		DepositDate,
		HoldDateTime,
		HoldReleaseDateTime,
		IrdPrintDateTime,
		IsSplit,
		CheckDigit,
		EPC,
		PayeeName,
		MakerName,
		CloseUserID,
		CloseUserName,
		IrdPrintUserID,
		IrdPrintUserName,
		ProcessUserID,
		ProcessUserName,
		IsPaperCapture,
		PaperCaptureFileName,
		PaperCaptureSourceGL,
		PaperCaptureGenLetter,
		AccountDefaultinfo,
		AccountAddressInfo,
		AccountPostingInfo,
		AccountLetterInfo,
		AccountFullName,
		AccountBankName,
		AccessedByUserID,
		AccessedByUserName,
		MarkedForReturnReason,
		ManualReturnRoutingNum,
		ReturnDateTime,
		RecordedDateTime,
		PayorReturnReason,
		LastSplitCategoryID,
		CarConf,
		MicrConf,
		PaperCaptureUserID,
		PaperCaptureUserName,
		IsIncoming,
	};

	/// <summary>
	/// Unlike most enums here, it has no [Serializable] attribute. IsIncoming is 6 here but 146 in
	/// EItemDetailField; the two are separate members.
	/// </summary>
	public enum ELogEntryField
	{
		LogType,
		LogDateTime,
		Subject,
		UserName,
		Computer,
		AuditType,
		IsIncoming,
		ReturnRef,
		LogID,
		PayorSequenceNum,
		Message,
	};

	/// <summary>
	/// All is 0, the default value.
	/// </summary>
	public enum EQueryRows
	{
		All,
		ByTop,
		ByStartEnd
	};


}
