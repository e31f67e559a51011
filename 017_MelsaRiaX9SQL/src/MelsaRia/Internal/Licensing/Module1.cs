/*
 * Declares the value sets shared by the licensing layer and the X9SQL code: one struct laid out
 * for marshalling, and enums for item, letter, routing, queue, audit and query states, plus field
 * indexes for X9.37 records. None of these types has methods. Each enum converts to and from its
 * integer, so a member's number matters more than its name wherever the value is stored or passed
 * as an integer. Many members set explicit values, several names share one value, and sentinels
 * such as -1 or a trailing Count or MAX member sit beside the real values. Inserting an unnumbered
 * member shifts every implicit value after it.
 */
using System;
using System.Runtime.InteropServices;
namespace MelsaRia.Internal.Licensing
{
	/// <summary>
	/// There is no StructLayout attribute, so C# gives the struct sequential layout. When
	/// marshalled, every field is 4 bytes: int-backed enums, ints, and bools as BOOL. That makes 19
	/// fields and 76 bytes in declared order, so reordering, adding or removing a field moves every
	/// later offset.
	/// </summary>
	internal struct LMOpenOptions
	{
		/// <summary>
		/// Marshals as the enum's int value, for example 108 for AmpSql.
		/// </summary>
		internal LicProductCode nProductCode;

		internal LicenseType eType;

		/// <summary>
		/// UnmanagedType.Bool marshals each flag as a 4-byte BOOL rather than one byte, which keeps
		/// every field 4 bytes apart.
		/// </summary>
		[MarshalAs(UnmanagedType.Bool)]
		internal bool bIsTemporary;

		[MarshalAs(UnmanagedType.Bool)]
		internal bool bAlwaysAllowVM;

		[MarshalAs(UnmanagedType.Bool)]
		internal bool bAlwaysAllowTS;

		[MarshalAs(UnmanagedType.Bool)]
		internal bool bSkipUser;

		[MarshalAs(UnmanagedType.Bool)]
		internal bool bOpenIfExpired;

		[MarshalAs(UnmanagedType.Bool)]
		internal bool bDeleteBadLicenses;

		[MarshalAs(UnmanagedType.Bool)]
		internal bool bSkipValidation;

		/// <summary>
		/// The nReserved fields hold their 4-byte slots in the layout; new LMOpenOptions() leaves
		/// them 0 and every flag false.
		/// </summary>
		internal int nReserved3;

		internal int nReserved4;

		[MarshalAs(UnmanagedType.Bool)]
		internal bool bLicMgr;

		[MarshalAs(UnmanagedType.Bool)]
		internal bool bInUserRegistry;

		internal int nReserved7;

		internal int nReserved8;

		internal int nReserved9;

		internal int nReserved10;

		internal int nReserved11;

		internal int nReserved12;
	}

	internal enum LM_DVAL : uint
	{
		/// <summary>
		/// Later members count up from 1, so DirDateTime is 6; no member is 0, so default(LM_DVAL)
		/// has no name.
		/// </summary>
		ExpireDateSoft = 1u,
		ExpireDateHard,
		LastUsedTime,
		LastUsedDate,
		LastClickUpdate,
		DirDateTime
	}

	internal enum LM_FEATURE : uint
	{
		/// <summary>
		/// Counts up from 5: LS_SPEED1 is 5 and LS_SPEED5 is 9.
		/// </summary>
		LS_SPEED1 = 5u,
		LS_SPEED2,
		LS_SPEED3,
		LS_SPEED4,
		LS_SPEED5
	}

	internal enum LM_NVAL
	{
		/// <summary>
		/// MAINFeatures starts at 1 and the list counts up to INSTALL_LIMIT at 12, so MAX_LM_NVALS
		/// is 13, one past the last real value.
		/// </summary>
		MAINFeatures = 1,
		OEMFeatures,
		LSFeatures,
		PRIVATEFeatures,
		RES3,
		SERIAL,
		EXP_COUNT,
		EXP_LIMIT,
		LAN_COUNT,
		LAN_LIMIT,
		INSTALL_COUNT,
		INSTALL_LIMIT,
		MAX_LM_NVALS,
		/// <summary>
		/// AMPFeatures is set back to 1 and is another name for MAINFeatures; Enum.ToString on 1
		/// may return either name.
		/// </summary>
		AMPFeatures = 1
	}

	internal enum LM_SVAL : uint
	{
		/// <summary>
		/// Counts 1 to 10; MAX_LM_SVALS is 11, one past AMPLMVersion.
		/// </summary>
		NicID = 1u,
		OEMID,
		OEMPW,
		SERIAL,
		Flags,
		DiskID,
		ExpMode,
		Name,
		Company,
		AMPLMVersion,
		MAX_LM_SVALS
	}

	internal enum LicAvailability
	{
		Available,
		AvailableWithWarning,
		NotAvailable
	}

	internal enum LicProductCode
	{
		/// <summary>
		/// AmpLib and Amplify are two names for 101; 102 and 110 have no member.
		/// </summary>
		AmpLib = 101,
		Amplify = 101,
		OEM = 103,
		Ax9Lib = 104,
		XipPrint = 105,
		AmpLibOEM = 106,
		LicenseServer = 107,
		AmpSql = 108,
		Ax9LibOEM = 109,
		AmpWeb = 111
	}

	internal enum LicResult
	{
		/// <summary>
		/// Success is 0 and Error 1, and Invalid_LFHANDLE is 18. The members after Start count up
		/// from 1000, so ServerDirInvalid is 1001 and RegistryIsLicenseServer 1026. A member
		/// inserted among them shifts every later code.
		/// </summary>
		Success,
		Error,
		Invalid_LFHANDLE = 18,
		Start = 1000,
		ServerDirInvalid,
		ServerLicenseRequired,
		Registry,
		NicOrDiskIDRequired,
		NicRequired,
		MachineLicenseMismatch,
		LicenseExpired,
		VirtualMachineNotAllowed,
		RoamingLicenseNotAllowed,
		RoamingLicenseRequired,
		InvalidDateTime,
		ServerDirLicenseMismatch,
		UNCServerDirRequired,
		Exception,
		FileRootInvalid,
		LicenseFileInvalid,
		ServerDirNotSet,
		ServerDirNoAccess,
		ServerDirNotWritable,
		ServerDirDoesNotExist,
		MultipleInstancesNotAllowed,
		CannotAddProcess,
		TerminalServicesNotAllowed,
		RoamingNotRoamable,
		RoamingNotInteractive,
		RegistryIsLicenseServer
	}

	internal enum LicenseType
	{
		/// <summary>
		/// NumTypes is 2, the count of the types before it, not a type of its own.
		/// </summary>
		Roaming,
		Registry,
		NumTypes
	}

	internal enum SF : uint
	{
		/// <summary>
		/// Values run 28 to 31 one step at a time: Level2 is 29, Level4 is 30 and Level8 is 31, so
		/// the number in a name is not its value.
		/// </summary>
		Level1 = 28u,
		Level2,
		Level4,
		Level8
	}

	internal enum X9_Feature
	{
		/// <summary>
		/// E13B through CickMode count 0 to 17. X937 is set to 19, X9180 to 22 and VMOK to 27, and
		/// AMC reaches 25 by counting on from X9180. No member has 18, 21 or 26.
		/// </summary>
		E13B,
		Server,
		Class1,
		Class2,
		Class3,
		Class4,
		Class5,
		IMGREPAIR,
		MICRVERIFY,
		MICRBATCH,
		FLDPARSE,
		BAR39,
		X9SORT,
		X9RCC,
		AmplibAccess,
		BARDM,
		PDFOUT,
		CickMode,
		X937 = 19,
		X9EDIT,
		X9180 = 22,
		X9TiffQualify,
		EndorseEdit,
		AMC,
		VMOK = 27
	}
}
namespace MelsaRia.X9SQL
{
	public enum ByteOrderType
	{
		/// <summary>
		/// Motorola (0) is the common label for big-endian byte order and Intel (1) for
		/// little-endian.
		/// </summary>
		Motorola,
		Intel
	}

	public enum DetailPage
	{
		/// <summary>
		/// Starts at 1, so default(DetailPage) is 0 and names no page.
		/// </summary>
		UnmatchedReturns = 1,
		ReturnsResearch
	}

	public enum DuplicateType
	{
		/// <summary>
		/// NotDuplicate is 0, so an unset value reads as not a duplicate.
		/// </summary>
		NotDuplicate,
		File,
		Image,
		MICR,
		ImageAndMICR
	}

	public enum EAdjustType
	{
		None,
		Member,
		Batch,
		Reverse,
		Cancel,
		Fee,
		LowerInterest,
		FromInterest
	}

	public enum EAuditType
	{
		/// <summary>
		/// Values are grouped by range and not declared in order, and each implicit member counts
		/// on from the explicit one above it. For example, Server 1 gives FileLoad 2 through Export
		/// 5, and LetterGen 120 gives Adjustment 121 and Redeposit 122. No two members share a
		/// value, but an unnumbered member inserted after Routing (101) would take 102, which
		/// ItemError already holds.
		/// </summary>
		General = 0,
		Server = 1,
		FileLoad,
		Purge,
		Email,
		Export,
		External = 80,
		GeneralItem = 100,
		Routing,
		UpdateItem = 300,
		Navigation = 150,
		ReserveItem,
		ReleaseItem,
		UpdateQueue = 128,
		UpdateSubQueue,
		LetterGen = 120,
		Adjustment,
		Redeposit,
		/// <summary>
		/// ManualHold through ManualReassign count on from 200 to 205. Explicit values then resume
		/// at 207, 208, 210, 211 and 214, and ManualPaperCapture through ManualEscalate run from
		/// 215 to 219.
		/// </summary>
		ManualGeneralItem = 200,
		ManualHold,
		ManualResearch,
		ManualFraud,
		ManualAdjustment,
		ManualReassign,
		ManualRedeposit = 207,
		ManualRematch,
		ManualSkipped = 210,
		ManualException = 211,
		ManualClose = 214,
		ManualPaperCapture,
		ManualLateReturns,
		ManualReturn,
		ManualReject,
		ManualEscalate,
		/// <summary>
		/// ManualLetterGen 301 and ManualIRD 302 continue from UpdateItem 300 in value, though
		/// declared far from it; ManualICLCreate takes 303.
		/// </summary>
		ManualLetterGen = 301,
		ManualIRD,
		ClientAppStart = 6,
		ItemError = 102,
		ManualICLCreate = 303
	}

	public enum EBenchmarkType
	{
		NotSet,
		Automatic,
		UnMatched,
		Research,
		BuisinessDefault,
		OverdrawnAccounts,
		Security
	}

	public enum EBofdMode
	{
		Add,
		Update
	}

	public enum EByID
	{
		FileID,
		BundleID,
		CLID,
		ItemID,
		ReturnItemID,
		DayDate
	}

	public enum ECalcStatus
	{
		Calculated,
		NotCalculated,
		InProcess
	}

	public enum EChargedOffStatus
	{
		NotChargedOff,
		ChargedOff,
		/// <summary>
		/// _0Normal names the stored 0; Unknown is never stored and means "leave unchanged".
		/// </summary>
		_0Normal = NotChargedOff,
		Unknown = -1
	}

	public enum ECheckListStatus
	{
		DoNotRun = 0,
		WaitingToRun = 1,
		WaitingToLoad = 2,
		Success = 3,
		WaitingFor187Load = 4,
		Error = 5,
		/// <summary>
		/// Fail is another name for Error (5).
		/// </summary>
		Fail = Error
	}

	public enum ECloseStatus
	{
		/// <summary>
		/// Values 0 to 40 are explicit and consecutive; CloseStatus29 to CloseStatus40 carry only
		/// their numbers, and default(ECloseStatus) is NotClosed.
		/// </summary>
		NotClosed = 0,
		Close = 1,
		ReversePaymentSend = 2,
		ReversePaymentCollection = 3,
		CollectionACH = 4,
		CollectionSpeedPay = 5,
		CollectionBranchDeposit = 6,
		UnableToCollect = 7,
		SendAdjustmentToFRB = 8,
		SendToMember = 9,
		DispositionToOther = 10,
		AccountRestricted = 11,
		AssignCase = 12,
		NoActionOverdraftCleared = 13,
		Collection = 14,
		Redeposit = 15,
		ExceptionComplete = 16,
		ReversePayment = 17,
		Fraud = 18,
		RedepositNotAdjusted = 19,
		NoAccount = 20,
		ClosedByDALSANO = 21,
		PaymentReversed = 22,
		NSFPaymentReversed = 23,
		PaymentAndFeeReversed = 24,
		NSFPaymentAndFeeReversed = 25,
		NonFraudAccountPositive = 26,
		NonFraudAccountNegative = 27,
		ForcePay = 28,
		CloseStatus29 = 29,
		CloseStatus30 = 30,
		CloseStatus31 = 31,
		CloseStatus32 = 32,
		CloseStatus33 = 33,
		CloseStatus34 = 34,
		CloseStatus35 = 35,
		CloseStatus36 = 36,
		CloseStatus37 = 37,
		CloseStatus38 = 38,
		CloseStatus39 = 39,
		CloseStatus40 = 40,
		/// <summary>
		/// Never stored: a status left at UNKNOWN is not written.
		/// </summary>
		UNKNOWN = -1
	}

	public enum ECounterType
	{
		ResetDaily,
		Continuous
	}

	public enum EDbTable
	{
		/// <summary>
		/// Explicit values 0 to 41 name tables in declared order; NoTable at 42 is one past the
		/// last table value.
		/// </summary>
		DBVersion = 0,
		FileLoadLog = 1,
		File = 2,
		CashLetter = 3,
		Bundle = 4,
		Item = 5,
		AddendumA = 6,
		AddendumB = 7,
		AddendumC = 8,
		ReturnItem = 9,
		ReturnAddendumA = 10,
		ReturnAddendumB = 11,
		ReturnAddendumC = 12,
		ReturnAddendumD = 13,
		AccountTotal = 14,
		NonHitTotal = 15,
		ImageViewDetails = 16,
		ImageViewData = 17,
		ImageViewAnalysis = 18,
		BundleControl = 19,
		BoxSummaries = 20,
		RoutingNumSummary = 21,
		CashLetterControl = 22,
		FileControl = 23,
		BOFD = 24,
		Payor = 25,
		FRB = 26,
		ItemSuspect = 27,
		DBLog = 28,
		User = 29,
		Channel = 30,
		ItemEx = 31,
		ItemAdjustment = 32,
		SumAccount = 33,
		SumLetter = 34,
		SumPostingNote = 35,
		InUseUser = 36,
		ProcessUser = 37,
		IrdPrintUserID = 38,
		CloseUserID = 39,
		AccessedByUser = 40,
		PaperCaptureUser = 41,
		NoTable = 42
	}

	public enum EDuplicateItemStatus
	{
		/// <summary>
		/// Duplicate is 0, so default(EDuplicateItemStatus) reads as Duplicate, not Original.
		/// </summary>
		Duplicate,
		Original,
		ReturnedDuplicate,
		Represented
	}

	public enum EExceptionFileType
	{
		Elf,
		Catalyst
	}

	public enum EFileDirection
	{
		All,
		Incoming,
		Outgoing
	}

	public enum EFileFormatType
	{
		Standard,
		Wells,
		BMO
	}

	public enum EGroupBy
	{
		None,
		ByFile,
		ByBundle,
		/// <summary>
		/// ByTransaction is set to 2, sharing that value with ByBundle; ByCashLetter and ByVendor
		/// count on to 3 and 4.
		/// </summary>
		ByTransaction = 2,
		ByCashLetter,
		ByVendor
	}

	public enum EIqaDefectType
	{
		/// <summary>
		/// Counts from 0 in declared order, ending with BackgroundRemoved at 27.
		/// </summary>
		BadCompressionTypeForPrinting,
		WrongOrMissingResolution,
		BadDimensions,
		MissingImage,
		InvalidFileFormat,
		InvalidDataTypes,
		GeneralTIFF,
		BadSubfileType,
		BadCompressionTypeForExchange,
		Multistrips,
		InvalidResolution,
		BadFillOrder,
		BadByteOrder,
		SkewNoiseCorners,
		NotBW,
		MissingOrCorruptTag,
		BadOrientation,
		BadSize,
		InvalidTIFFOptions,
		NotTIFF,
		EOFB,
		BadPhotometricInterpretation,
		DecompressionFailure,
		MismatchedMICR,
		Duplicate,
		TooDark,
		PrivateTag,
		BackgroundRemoved
	}

	public enum EItemAdjustmentStatus
	{
		NotDetermined = 0,
		Waiting = 1,
		InProcess = 2,
		Processed = 3,
		TriedButNotAdjusted = 90,
		AdjustedButNoteNotPosted = 92,
		NoAccessNumber = 93,
		BatchError = 98,
		CriticalError = 99,
		/// <summary>
		/// QueuedForRedeposit is 4: it is declared last but falls numerically between Processed (3)
		/// and the error codes from 90.
		/// </summary>
		QueuedForRedeposit = 4
	}

	public enum EItemAdjustmentType
	{
		/// <summary>
		/// Member is 0 and None is -1, so default(EItemAdjustmentType) is Member, not None; the
		/// values 0 to 6, 10 and 11 are declared out of order.
		/// </summary>
		Member,
		ReverseMember = 10,
		FRBandBusinessUnit = 1,
		FRBandRedeposit = 11,
		Bu2Bu = 2,
		RedepositFile = 3,
		Bu2BuSplit = 4,
		Bu2Redeposit = 5,
		PaperOverrideAndBusinessUnit = 6,
		None = -1
	}

	public enum EItemStatus
	{
		/// <summary>
		/// Values are explicit and leave gaps at 6 to 9, 25 to 30 and 32 to 36.
		/// </summary>
		Presented = 0,
		MarkedForReturn = 1,
		Returned = 2,
		WaitingReview = 3,
		InvalidForReturn = 4,
		All = 5,
		Completed = 10,
		Unmatched = 11,
		Research = 12,
		Hold = 13,
		Exceptions = 14,
		Redeposits = 15,
		LateReturns = 16,
		MarkedForDeposit = 17,
		Deposited = 18,
		InvalidForDeposit = 19,
		Verify = 20,
		Holder = 21,
		Cashier = 22,
		Manager = 23,
		ValidationComplete = 24,
		/// <summary>
		/// The status the returns search offers in the routing mode and the statuses given to items
		/// loaded straight into the complete and redeposit categories.
		/// </summary>
		OutForwardsCompleted = 31,
		CompleteLoaded = 37,
		RedepositLoaded = 38
	}

	public enum EItemType
	{
		All,
		ForwardItem,
		ReturnItem,
		CreditItem,
		/// <summary>
		/// Invalid is -1, while default(EItemType) is All (0).
		/// </summary>
		Invalid = -1
	}

	public enum ELetterStatus
	{
		/// <summary>
		/// Suppress is 0, so default(ELetterStatus) reads as Suppress rather than Waiting.
		/// </summary>
		Suppress = 0,
		Waiting = 1,
		Error = 99,
		Processing = 2,
		Complete = 3,
		/// <summary>
		/// From Preparing onward the values form bands: 100 preparing, 190 to 194 preparing errors,
		/// 200 prepared, 300 printing, 390 printing error, and 400 and 401 printed or skipped.
		/// </summary>
		Preparing = 100,
		ErrorPreparing = 190,
		ErrorVoidedPDF = 191,
		ErrorVoidedPdfForRedeposit = 192,
		ErrorNoHold = 193,
		ErrorNotAdjusted = 194,
		/// <summary>
		/// ErrorMaxPreparing shares 194 with ErrorNotAdjusted, the highest preparing error, and
		/// ErrorMaxPrinting shares 390 with ErrorPrinting; ToString on either value may return
		/// either name.
		/// </summary>
		ErrorMaxPreparing = 194,
		Prepared = 200,
		Printing = 300,
		ErrorPrinting = 390,
		ErrorMaxPrinting = 390,
		Printed = 400,
		PrintingSkipped = 401
	}

	public enum ELetterType
	{
		NoLetter,
		OverdrawnLetter,
		NonOverdrawnLetter,
		RedepositLetter,
		TBDLetter,
		Error = 99
	}

	public enum ELettersToProcess
	{
		All,
		Type1AndType2,
		Type3,
		/// <summary>
		/// NotSet is another name for All (0).
		/// </summary>
		NotSet = All
	}

	public enum ELogType
	{
		Information,
		Warning,
		Error,
		Techy,
		ItemInformation,
		/// <summary>
		/// ItemAudit is set to 4 and is another name for ItemInformation.
		/// </summary>
		ItemAudit = 4
	}

	public enum EMatchType
	{
		/// <summary>
		/// Automatic results run 1 to 7, then 9 and 10, with Unmatched at 99.
		/// </summary>
		Complete = 1,
		MatchedWithSeqNum35to28,
		MatchedWithFullMicr,
		MatchedWithParitalMicr,
		MatchedWithImage,
		MatchedWithSeqNum32to26,
		MatchedWithReturnItem,
		MatchedWithFullClearingHistory = 9,
		PaperItemAccountManuallyEntered = 10,
		Unmatched = 99,
		/// <summary>
		/// Every member from ManualMatchTypes (100) up has a Manual name, and no member below it
		/// does. ManualComplete through ManualMatchedWithReturnItem sit 100 above their automatic
		/// counterparts, for example ManualMatchedWithImage 105 against MatchedWithImage 5.
		/// ManualUnmatched 199 likewise sits 100 above Unmatched.
		/// </summary>
		ManualMatchTypes = 100,
		ManualComplete = 101,
		ManualMatchedWithSeqNum35to28 = 102,
		ManualMatchedWithFullMicr = 103,
		ManualMatchedWithParitalMicr = 104,
		ManualMatchedWithImage = 105,
		ManualMatchedWithSeqNum32to26 = 106,
		ManualMatchedWithReturnItem = 107,
		ManualMatchAccountManuallyEntered = 109,
		ManualUnmatched = 199,
		/// <summary>
		/// _99NoMatch is another name for Unmatched (99).
		/// </summary>
		_99NoMatch = Unmatched
	}

	public enum EOverdrawnStatus
	{
		/// <summary>
		/// NotDetermined is -1, so default(EOverdrawnStatus) is NotOverdrawn (0), a value No also
		/// names.
		/// </summary>
		NotDetermined = -1,
		NotOverdrawn = 0,
		Overdrawn = 1,
		No = NotOverdrawn
	}

	public enum EPostingNoteStatus
	{
		/// <summary>
		/// Posted is 3 with no member at 2; ErrorPosting is 99.
		/// </summary>
		NotPosted = 0,
		Waiting = 1,
		Posted = 3,
		ErrorPosting = 99
	}

	public enum EQueueType
	{
		/// <summary>
		/// Several names share each value; for example, 4 is ValidationQueue, Queue4,
		/// SuspectLoadQueue, Validation and localFileQueue.
		/// </summary>
		ExportQueue = 1,
		Queue1 = 1,
		FileLoadQueue = 2,
		Queue2 = 2,
		LetterQueue = 3,
		Queue3 = 3,
		ValidationQueue = 4,
		Queue4 = 4,
		CARQueue = 5,
		PreFileLoadQueue = 5,
		/// <summary>
		/// SuspectLoadQueue is 4, the validation value, while SuspectLoad is 6.
		/// </summary>
		SuspectLoadQueue = 4,
		Queue5 = 5,
		/// <summary>
		/// The names the service's workers use. FILELOAD is the pre-file-load worker's queue,
		/// localFileQueue the validation worker's and SuspectLoad the suspect-load worker's own
		/// (on a shared queue each worker would take and drop the other's tasks).
		/// </summary>
		Export = 1,
		FileLoad = 2,
		Letter = 3,
		LetterTask = 3,
		Validation = 4,
		SuspectLoad = 6,
		localFileQueue = 4,
		PreFileLoad = 5,
		CAR = 5,
		/// <summary>
		/// FileLoad (2) and FILELOAD (5) differ only in case but hold different values, so a
		/// case-insensitive name lookup may yield either.
		/// </summary>
		FILELOAD = 5
	}

	public enum EReservation
	{
		NoRequirement,
		RequireReservation,
		RequireNoReservation
	}

	public enum EReturnClearingStatus
	{
		Unknown = 0,
		First = 1,
		Second = 2
	}

	public enum EReturnableResult
	{
		/// <summary>
		/// IsReturnable is 0, so default(EReturnableResult) reads as returnable.
		/// </summary>
		IsReturnable = 0,
		NotMarkedForReturn = 1,
		NoReturnReason = 2,
		NoReturnRoutingNum = 3,
		InvalidReturnRoutingNum = 4,
		NotReturnable = 5,
		NoFile = 6,
		NoImage = 7,
		NoVendor = 8,
		NoItemID = 9
	}

	public enum EReviewAction
	{
		/// <summary>
		/// Values 6 and 9 have no member.
		/// </summary>
		Close = 0,
		Hold = 1,
		Research = 2,
		Fraud = 3,
		AdjustAccount = 4,
		Reassign = 5,
		Redeposit = 7,
		Rematch = 8,
		Skip = 10,
		Exception = 11,
		PrintLetter = 12,
		PrintIRD = 13,
		LateReturns = 14,
		Save = 15,
		LookupAccountAndTransferToResearch = 16,
		Return = 17,
		Reject = 18,
		Escalate = 19
	}

	public enum ERoutingRule
	{
		/// <summary>
		/// Values fall in bands: 0 to 32 for rules, 90 to 99 for errors, and 201 and 202 for
		/// acceptance and review. Undefined is -1, so default(ERoutingRule) is Unmatched (0).
		/// </summary>
		Unmatched = 0,
		MatchedOnly = 1,
		NoAccountIn937 = 2,
		SplitPayment = 3,
		AutoRedeposit = 4,
		AutoSendToMember = 5,
		ByAccount = 8,
		UnknownHistory = 10,
		UnknownRouting = 11,
		DuplicateReturn = 12,
		AccountNotFoundInSystem = 13,
		CreditOnly = 15,
		OriginalAmountDoesNotMatch = 16,
		AutoAdjustedSecurity = 18,
		AccountFoundWithNoAccessNumber = 19,
		NotAutoAdjustedSecurity = 20,
		SplitAccountNotFoundInSystem = 21,
		NoChannel = 22,
		CreditOnlySplit = 23,
		AutoAdjustedBusinessDefault = 24,
		AutoAdjustedOverdrawnAccounts = 25,
		RedepositNoHold = 26,
		ChargedOff = 27,
		ManuallyMovedToExceptions = 28,
		LateReturn = 29,
		CLOC = 30,
		AccountIsClosed = 31,
		AccountIsClosedSplit = 32,
		MatchingError = 90,
		AccountLookupError = 91,
		PostingError = 92,
		GeneralErrorButAdjusted = 93,
		GeneralErrorAndUnmatched = 94,
		DatabaseIsBusyError = 95,
		NoBusinessDay = 97,
		SystemDown = 98,
		GeneralError = 99,
		AutoAccepted = 201,
		GeneralReview = 202,
		Undefined = -1
	}

	public enum ERoutingStatus
	{
		NotProcessed = 0,
		Waiting = 1,
		InProcess = 2,
		Processed = 3,
		WaitingAdjustment = 4,
		ProcessedWithNoAdjustment = 5,
		/// <summary>
		/// The error values sit at 90 and 99, apart from the 0 to 5 progression.
		/// </summary>
		AdjustmentError = 90,
		Error = 99
	}

	public enum EServiceResult
	{
		/// <summary>
		/// Error is 0, so an unset EServiceResult reads as Error, not Success.
		/// </summary>
		Error,
		Success,
		SystemDown
	}

	public enum ESuspectField
	{
		RoutingNum,
		Account,
		Amount,
		CheckNum
	}

	public enum ESuspectStatus
	{
		NotSuspect = 0,
		WaitingForReview = 1,
		Accept = 2,
		/// <summary>
		/// Each automatic status repeats the digit of its manual one: Accept 2 and AutoAccept 22,
		/// Correct 3 and AutoCorrect 33, Adjust 4 and AutoAdjust 44.
		/// </summary>
		AutoAccept = 22,
		Correct = 3,
		AutoCorrect = 33,
		Adjust = 4,
		AutoAdjust = 44,
		MarkForRejection = 5,
		Reject = 6,
		Unknown = 99
	}

	public enum ESuspectType
	{
		/// <summary>
		/// All is 0, so default(ESuspectType) is All; Unknown is 99.
		/// </summary>
		All,
		Duplicate,
		Micr,
		Amount,
		Iqa,
		Bofd,
		Unknown = 99,
		/// <summary>
		/// Not a suspect: it has no suspect table.
		/// </summary>
		Normal = -1
	}

	public enum ESystemMode
	{
		/// <summary>
		/// Starts at 1 and counts to 5, so 0 is no mode.
		/// </summary>
		X9Returns_InForwards_OutReturns = 1,
		Vendor,
		MultiSuspect,
		ReturnDeposits_Routing_InReturns_OutForwards,
		ReturnDeposits_NonRouting_InReturns_OutForwards
	}

	public enum EValidationMode
	{
		Tiff,
		MicrAndIqa,
		ConvertTo187,
		Endorse,
		CAR,
		Bofd,
		CleanUp
	}

	public enum ExtractRecordType
	{
		X937File,
		X937CashLetter,
		X937Bundle,
		X937Item,
		X937ReturnItem
	}

	public enum FileEncodingType
	{
		ASCII,
		EBCDIC
	}

	public enum ImageFormatType
	{
		GIF,
		JPEG,
		PNG,
		TIF,
		/// <summary>
		/// TIFF is another name for TIF (3).
		/// </summary>
		TIFF = TIF
	}

	public enum PostingFileType
	{
		Catalyst,
		Nacha
	}

	public enum ResultCode
	{
		/// <summary>
		/// Empty is 0 and Success is 1, so a default ResultCode is Empty, not Success. Each later
		/// code counts on by one, ending with NoImages at 42.
		/// </summary>
		Empty,
		Success,
		UnrecognizedFileFormat,
		NullObjectError,
		InvalidExtractConfiguration,
		DirectoryDoesNotExist,
		FileDoesNotExist,
		DuplicateFileError,
		ParsingError,
		FileIOError,
		MissingLicense,
		InvalidLicense,
		NoRecordsPresent,
		DBLoadingError,
		DBRetrieveError,
		X937FileGenerateError,
		MissingFileID,
		DirectoryLoadingError,
		X937FromSelectionError,
		InvalidDBConnectionString,
		UnknownError,
		ErrorCreatingReturnFile,
		TooManyDuplicates,
		DatabaseBusy,
		MissingVendor,
		MissingChannel,
		ItemNotFound,
		BundleNotFound,
		NoReservation,
		MissingItemID,
		SuspectExists,
		ItemNotReserved,
		ItemAlreadyReserved,
		TooManyItemsUpdated,
		ItemNotReleased,
		TooManyItemsReleased,
		NoDatabaseServer,
		NoDatabase,
		AccountingSystemIsDown,
		ItemAdjustError,
		PostingError,
		AccountingSystemError,
		NoImages
	}
}
namespace MelsaRia.X9SQL.ICL
{
	public enum EArchiveScheme
	{
		OneFolder,
		ByDay
	}

	public enum X937Record01Field
	{
		/// <summary>
		/// Count (28) equals the number of fields before it, so it can size an array indexed by
		/// these members; a new field must go before Count to keep that true.
		/// </summary>
		FileName,
		FileURL,
		Encoding,
		Endian,
		LoadDateTime,
		RecordType,
		StandardLevel,
		TestFileIndicator,
		ImmediateDestinationRoutingNumber,
		ImmediateOriginRoutingNumber,
		FileCreationDate,
		FileCreationTime,
		ResendIndicator,
		ImmediateDestinationName,
		ImmediateOriginName,
		FileIDModifier,
		CountryCode,
		UserField,
		CompanionDocIndicator,
		FileHash,
		VendorIndicator,
		IsIncoming,
		ChannelID,
		FileReleased,
		FileReleaseUserID,
		FileReleaseDateTime,
		FileRef,
		FileSize,
		Count
	}

	public enum X937Record10Field
	{
		/// <summary>
		/// FileID is 0 and Count is 17; inserting a field shifts every later index.
		/// </summary>
		FileID,
		RecordType,
		CollectionTypeIndicator,
		DestinationRoutingNumber,
		ECEInstitutionRoutingNumber,
		CashLetterBusinessDate,
		CashLetterCreationDate,
		CashLetterCreationTime,
		CashLetterRecordTypeIndicator,
		CashLetterDocumentationTypeIndicator,
		CashLetterID,
		OriginatorContactName,
		OriginatorContactPhoneNumber,
		FedWorkType,
		ReturnsIndicator,
		UserField,
		Reserved,
		Count
	}

	public enum X937Record20Field
	{
		/// <summary>
		/// CashLetterID is 0 and Count is 13.
		/// </summary>
		CashLetterID,
		RecordType,
		CollectionTypeIndicator,
		DestinationRoutingNumber,
		ECEInstitutionRoutingNumber,
		BundleBusinessDate,
		BundleCreationDate,
		BundleID,
		BundleSequenceNumber,
		CycleNumber,
		ReturnLocationRoutingNumber,
		UserField,
		Reserved,
		Count
	}

	public enum X937Record25Field
	{
		/// <summary>
		/// Count is 43. Each field's index is its position, for example OnUsField1 at 16 and
		/// FrontImageDataIndex at 32, so inserting a field shifts every later index.
		/// </summary>
		BundleID,
		RecordType,
		AuxilliaryOnUs,
		ExternalProcessingCode,
		PayorBankRoutingNumber,
		PayorBankRoutingNumberCheckDigit,
		OnUs,
		ItemAmount,
		ECEInstitutionItemSequenceNumber,
		DocumentationTypeIndicator,
		ReturnAcceptanceIndicator,
		MICRValidIndicator,
		BOFDIndicator,
		CheckDetailRecordAddendumCount,
		CorrectionIndicator,
		ArchiveTypeIndicator,
		OnUsField1,
		OnUsField2,
		OnUsField3,
		OnUsField4,
		OnUsField5,
		OnUsField6,
		IngestedAsDuplicate,
		IsMicrDuplicate,
		IsImageDuplicate,
		IXRoutingNum,
		IXOnUs,
		IXAuxOnUs,
		AccountNum,
		CheckNum,
		IXAccountNum,
		IXCheckNum,
		FrontImageDataIndex,
		FrontImageDataLength,
		RearImageDataIndex,
		RearImageDataLength,
		PickListRef,
		UserID,
		ItemCategoryID,
		ItemChannelID,
		ImageFileID,
		ItemStatus,
		IngestedItemStatus,
		Count
	}
}
namespace MelsaRia.X9SQL.Import
{
	public enum EEndorsingBankIdentifier
	{
		/// <summary>
		/// Starts at 2, so PayorBank is 3 and 0 names no member.
		/// </summary>
		OtherReturningBank = 2,
		PayorBank
	}
}
namespace MelsaRia.X9SQL.Query
{
	[Serializable]
	public enum EFieldCompareMethod
	{
		/// <summary>
		/// Binary serialization of an enum stores its numeric value, so reordering these members
		/// changes what stored values mean; Full is 0.
		/// </summary>
		Full,
		Left,
		Right,
		Numeric,
		IsNotNull,
		IsNull,
		IsNotNullOrEmpty,
		IsNullOrEmpty,
		Date,
		Like
	}

	[Serializable]
	internal enum EFieldDataType
	{
		String,
		Bool,
		Date,
		Number
	}

	[Serializable]
	public enum EFieldOrder
	{
		/// <summary>
		/// NoOrder is 0, so an unset EFieldOrder reads as NoOrder.
		/// </summary>
		NoOrder,
		Ascending,
		Descending,
		Priority
	}
}
