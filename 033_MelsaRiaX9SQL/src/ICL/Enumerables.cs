/*
 * Gives each X9.37 image cash letter record type, and the fields of several of those records, a
 * zero-based index in declaration order. Each *Field enum starts with one or more ID members such
 * as ReturnItemID, BundleID or CashLetterID, then RecordType, then the record's own fields, and
 * ends with Count. Because Count is declared last with implicit numbering, its value equals the
 * number of members before it. X937RecordType also lists record types that have no field enum in
 * this file.
 */
namespace MelsaRia.X9SQL.ICL
{
	/// <summary>
	/// Unlike the *Field enums, this one has no ID or RecordType member, and many of its names end
	/// in a record number such as 31, 32, 35 or 52.
	/// </summary>
	public enum X937Record31MiscParm
	{
		MatchWithItems,
		IXRoutinNum31,
		IXAccountNum31,
		IXCheckNum31,
		BankDate35,
		SequenceNum35,
		RoutingNum35,
		ImageDataHash52,
		IXImageDataHash52,
		BankDate32,
		SequenceNum32,
		RoutingNum32,
		FirstBankDate32,
		FirstSequenceNum32,
		FirstBankDate35,
		FirstSequenceNum35,
		UnmatchedStatus,
		UnmatchedCategoryID,
		MatchedStatus,
		MatchedCategoryID,
		CheckForDuplicateItems,
		CheckForDuplicateMicr,
		CheckForDuplicateSeqNums,

		/// <summary>
		/// Takes the value 23, one past CheckForDuplicateSeqNums at 22.
		/// </summary>
		Count
	};

	/// <summary>
	/// ReturnItemID is 0, so RecordType is 1 and Reserved is 13, which gives Count 14.
	/// </summary>
	public enum X937Record32Field
	{
		ReturnItemID,
		RecordType,
		ReturnAddendumARecordNumber,
		BOFDRoutingNumber,
		BOFDBusinessDate,
		BOFDItemSequenceNumber,
		BOFDDepositAccountNumber,
		BOFDDepositBranch,
		PayeeName,
		TruncationIndicator,
		BOFDConversionIndicator,
		BOFDCorrectionIndicator,
		UserField,
		Reserved,

		Count
	};

	public enum X937Record33Field
	{
		ReturnItemID,
		RecordType,
		PayorBankName,
		AuxilliaryOnUs,
		PayorBankItemSequenceNumber,
		PayorBankBusinessDate,
		PayorAccountName,

		Count
	};

	public enum X937Record34Field
	{
		ReturnItemID,
		RecordType,
		Length,
		VariableSizeRecordIndicator,
		MicrofilmArchiveSequenceNumber,
		LengthOfImageArchiveSequence,
		ImageArchiveSequenceNumberIndex,
		ImageArchiveSequenceNumberHash,
		Description,
		UserField,
		Reserved,

		Count
	};

	public enum X937Record35Field
	{
		ReturnItemID,
		RecordType,
		ReturnAddendumDRecordNumber,
		EndorsingBankRoutingNumber,
		EndorsingBankEndorsementDate,
		EndorsingBankItemSequenceNumber,
		TruncationIndicator,
		EndorsingBankConversionIndicator,
		EndorsingBankCorrectionIndicator,
		ReturnReason,
		UserField,
		Reserved,

		Count
	};

	public enum X937Record40Field
	{
		CashLetterID,
		RecordType,
		DestinationRoutingNumber,
		LowKeyAccount,
		HighKeyAccount,
		TotalItemCount,
		TotalItemAmount,
		UserField,
		Reserved,

		Count
	};

	public enum X937Record41Field
	{
		CashLetterID,
		RecordType,
		DestinationRoutingNumber,
		NonHitIndicator,
		TotalItemCount,
		TotalItemAmount,
		UserField,
		Reserved,

		Count
	};

	/// <summary>
	/// Three ID members come before RecordType here, so RecordType is 3 rather than 1 as in most
	/// other enums.
	/// </summary>
	public enum X937Record50Field
	{
		ItemID,
		ReturnItemID,
		CreditItemID,
		RecordType,
		ImageIndicator,
		ImageCreatorRoutingNumber,
		ImageCreatorDate,
		ImageViewFormatIndicator,
		ImageViewCompressionAlgorithmIdentifier,
		ImageViewDataSize,
		ViewSideIndicator,
		ViewDescriptor,
		DigitalSignatureIndicator,
		DigitalSignatureMethod,
		SecurityKeySize,
		StartOfProtectedData,
		LengthOfProtectedData,
		ImageRecreateIndicator,
		UserField,
		/// <summary>
		/// Spelled Reserve, unlike the Reserved members elsewhere in this file, so any code that
		/// refers to it by name must use this spelling.
		/// </summary>
		Reserve,

		Count
	};

	/// <summary>
	/// X937Record31MiscParm has members named ImageDataHash52 and IXImageDataHash52, matching the
	/// last two fields here, which are 23 and 24.
	/// </summary>
	public enum X937Record52Field
	{
		ImgDetailID,
		RecordType,
		Length,
		ECEInstitutionRoutingNumber,
		BundleBusinessDate,
		CycleNumber,
		ECEInstitutionItemSequenceNumber,
		SecurityOriginatorName,
		SecurityAuthenticatorName,
		SecurityKeyName,
		ClippingOrigin,
		ClippingCoordinateh1,
		ClippingCoordinateh2,
		ClippingCoordinatev1,
		ClippingCoordinatev2,
		ImageReferenceKeyLength,
		ImageReferenceKeyIndex,
		ImageReferenceHash,
		DigitalSignatureLength,
		DigitalSignatureIndex,
		DigitalSignatureHash,
		ImageDataLength,
		ImageDataIndex,
		ImageDataHash,
		IXImageDataHash,

		Count
	};

	public enum X937Record54Field
	{
		ImgDetailID,
		RecordType,
		GlobalImageQuality,
		GlobalImageUsability,
		ImageBankSpecificTest,
		PartialImage,
		ExcessiveImageSlew,
		PiggybackImage,
		TooLightOrTooDark,
		StreaksOrBands,
		BelowMinimumImageSize,
		ExceedsMaximumImageSize,
		/// <summary>
		/// The reserved slots are numbered from Reserved1 to Reserved20 across three runs, so each
		/// keeps its own position. Removing one would lower the value of every later member,
		/// including Count, which is now 47.
		/// </summary>
		Reserved1,
		Reserved2,
		Reserved3,
		Reserved4,
		Reserved5,
		Reserved6,
		Reserved7,
		Reserved8,
		Reserved9,
		Reserved10,
		Reserved11,
		Reserved12,
		Reserved13,
		ImageEnabledPOD,
		SourceDocumentBad,
		DateUsability,
		PayeeUsability,
		ConvenienceAmountUsability,
		AmountInWordsUsability,
		SignatureUsability,
		PayorNameAndAddressUsability,
		MICRLineUsability,
		MemoLineUsability,
		PayorBankNameAndAddressUsability,
		PayeeEndorsementUsability,
		BOFDEndorsementUsability,
		TransitEndorsementUsability,
		Reserved14,
		Reserved15,
		Reserved16,
		Reserved17,
		Reserved18,
		Reserved19,
		UserField,
		Reserved20,

		Count
	};

	public enum X937Record61Field
	{
		BundleID,
		CLID,
		RecordType,
		RecordUsageIndicator,
		AuxilliaryOnUs,
		EPC,
		RoutingNum,
		AccountNum,
		ItemAmount,
		SequenceNum,
		DocTypeIndicator,
		TypeOfAccountCode,
		SourceOfWork,
		WorkType,
		DebitCreditIndicator,
		Reserved,
		FrontImageDataIndex,
		FrontImageDataLength,
		RearImageDataIndex,
		RearImageDataLength,
		PickListRef,
		UserID,
		BusinessUserID,
		ItemCategoryID,
		ItemChannelID,

		Count
	};

	/// <summary>
	/// Same-named members sit at different positions than in X937Record61Field, so their values
	/// differ. For example, ItemAmount is 3 here and 8 there, so a value from one enum cannot be
	/// read as the other.
	/// </summary>
	public enum X937Record61WellsField
	{
		BundleID,
		CLID,
		RecordType,
		ItemAmount,
		AccountNum,
		ProcessControl,
		RoutingNum,
		SerialNum,
		SequenceNum,
		EPC,
		TypeOfAccountCode,
		SourceOfWork,
		Reserved,
		FrontImageDataIndex,
		FrontImageDataLength,
		RearImageDataIndex,
		RearImageDataLength,
		PickListRef,
		UserID,
		BusinessUserID,
		ItemCategoryID,
		ItemChannelID,

		Count
	};

	/// <summary>
	/// Five ID members come before RecordType, so RecordType is 5.
	/// </summary>
	public enum X937Record68Field
	{
		ItemID,
		ReturnItemID,
		FileID,
		CLID,
		BundleID,
		RecordType,
		OwnerIdentifierIndicator,
		OwnerIdentifier,
		OwnerIdentifierModifier,
		UserRecordFormatType,
		FormatTypeVersionLevel,
		UserDataLength,

		Count
	};

	/// <summary>
	/// The first twelve members match X937Record68Field in name and order, so they share values 0
	/// to 11. The five extra members raise Count from 12 to 17.
	/// </summary>
	public enum X937Record68Field_MINEVEL
	{
		ItemID,
		ReturnItemID,
		FileID,
		CLID,
		BundleID,
		RecordType,
		OwnerIdentifierIndicator,
		OwnerIdentifier,
		OwnerIdentifierModifier,
		UserRecordFormatType,
		FormatTypeVersionLevel,
		UserDataLength,
		EarlyWarningCode1,
		EarlyWarningCode2,
		EarlyWarningCode3,
		MemberTier,
		MemberScore,

		Count
	};

	/// <summary>
	/// With UserData as its only member, Count is 1.
	/// </summary>
	public enum X937Record68MiscParm
	{
		UserData,

		Count
	};

	public enum X937Record70Field
	{
		BundleID,
		RecordType,
		ItemsWithinBundleCount,
		BundleTotalAmount,
		MICRValidTotalAmount,
		ImagesWithinBundleCount,
		UserField,
		Reserved,

		Count
	};

	public enum X937Record75Field
	{
		CashLetterID,
		RecordType,
		DestinationRoutingNumber,
		BoxSequenceNumber,
		BoxBundleCount,
		BoxNumberID,
		BoxTotalAmount,
		Reserved,

		Count
	};

	public enum X937Record85Field
	{
		CashLetterID,
		RecordType,
		RoutingNumberWithinCashLetter,
		RoutingNumberTotalAmount,
		RoutingNumberItemCount,
		UserField,
		Reserved,

		Count
	};

	public enum X937Record90Field
	{
		CashLetterID,
		RecordType,
		BundleCount,
		ItemsWithinCashLetterCount,
		CashLetterTotalAmount,
		ImagesWithinCashLetterCount,
		ECEInstitutionName,
		SettlementDate,
		Reserved,

		Count
	};

	public enum X937Record99Field
	{
		FileID,
		RecordType,
		CashLetterCount,
		TotalRecordCount,
		TotalItemCount,
		FileTotalAmount,
		ImmediateOriginContactName,
		ImmediateOriginContactPhoneNumber,
		Reserved,

		Count
	};

	/// <summary>
	/// Values are positions, not record numbers: X937Record01 is 0 and X937Record99 is 24.
	/// X937Record68 (18) comes before X937Record66 (19), so sorting by value does not follow
	/// numeric record order.
	/// </summary>
	public enum X937RecordType
	{
		X937Record01,
		X937Record10,
		X937Record20,
		X937Record25,
		X937Record26,
		X937Record27,
		X937Record28,
		X937Record31,
		X937Record32,
		X937Record33,
		X937Record34,
		X937Record35,
		X937Record40,
		X937Record41,
		X937Record50,
		X937Record52,
		X937Record54,
		X937Record61,
		X937Record68,
		X937Record66,
		X937Record70,
		X937Record75,
		X937Record85,
		X937Record90,
		X937Record99
	};
}
