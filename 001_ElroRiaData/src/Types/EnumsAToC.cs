using ElroRia.Data.Models;
using ElroRia.Data.Types;
using MelsaRia.Tools;
using System;
using System.ComponentModel;

namespace ElroRia.Data.Types
{
	/// <summary>
	/// The numbers are explicit and not in sequence: ItemAccounting_PolicyAccount is 47 while the
	/// ItemAccounting values continue from 23, and CheckTypes goes from 35 to 46. A new member has
	/// to avoid values already taken.
	/// </summary>
	public enum AliasType
	{
		Status_NoStatus,
		Status_Captured,
		Status_WaitingForReview,
		Status_ReadyForExport,
		Status_Exclusion,
		Status_ExportComplete,
		/// <summary>
		/// The Status values take 0 to 5. Values 6 to 8 are unused.
		/// </summary>
		DepositAccount = 9,
		Section = 10,
		Item_CustomString1 = 11,
		Item_CustomString2,
		Item_CustomString3,
		Item_CustomString4,
		Item_CustomAmount1,
		Item_CustomAmount2,
		Item_CustomBool1,
		Item_CustomBool2,
		Item_CustomInteger1,
		Item_CustomInteger2,
		Item_CustomDateTime1,
		Item_CustomDateTime2,
		/// <summary>
		/// It is placed among the ItemAccounting members but set to 47 explicitly. The next member
		/// resets to 23, so the ItemAccounting custom fields run from 23 to 34.
		/// </summary>
		ItemAccounting_PolicyAccount = 47,
		ItemAccounting_CustomString1 = 23,
		ItemAccounting_CustomString2,
		ItemAccounting_CustomString3,
		ItemAccounting_CustomString4,
		ItemAccounting_CustomAmount1,
		ItemAccounting_CustomAmount2,
		ItemAccounting_CustomBool1,
		ItemAccounting_CustomBool2,
		ItemAccounting_CustomInteger1,
		ItemAccounting_CustomInteger2,
		ItemAccounting_CustomDateTime1,
		ItemAccounting_CustomDateTime2,
		CheckTypes_CustomString1 = 35,
		CheckTypes_CustomString2,
		CheckTypes_CustomString3,
		CheckTypes_CustomString4,
		CheckTypes_CustomAmount1,
		CheckTypes_CustomAmount2,
		CheckTypes_CustomBool1,
		CheckTypes_CustomBool2,
		CheckTypes_CustomInteger1,
		CheckTypes_CustomInteger2,
		CheckTypes_CustomDateTime1,
		CheckTypes_CustomDateTime2,
		Action_NoStatus = 100,
		Action_Captured,
		Action_WaitingForReview,
		Action_ReadyForExport,
		Action_Exclusion,
		Action_ExportComplete
	}

	/// <summary>
	/// The values are mixed decimal and hex. Error is 0x3E8, which is 1000, and later codes count
	/// up from there. TooManyExceptions at 900 is below Error.
	/// </summary>
	public enum AmcResultCode
	{
		Success = 0x0,
		TooManyExceptions = 900,
		Error = 0x3E8,
		ListNotFound = 0x3E9,
		PathNotFound = 0x3EA,
		NotImplemented = 0x3EB,
		UserNotFound = 0x3EC,
		NoOpenBatchesForUser = 0x3ED,
		NoItemsForFile = 0x3EE,
		Empty = 0x3EF,
		UnrecognizedFileFormat = 0x3F0,
		NullObjectError = 0x3F1,
		InvalidExtractConfiguration = 0x3F2,
		DirectoryDoesNotExist = 0x3F3,
		FileDoesNotExist = 0x3F4,
		DuplicateFileError = 0x3F5,
		ParsingError = 0x3F6,
		FileIOError = 0x3F7,
		MissingLicense = 0x3F8,
		InvalidLicense = 0x3F9,
		NoRecordsPresent = 0x3FA,
		DBLoadingError = 0x3FB,
		DBRetrieveError = 0x3FC,
		X937FileGenerateError = 0x3FD,
		MissingFileID = 0x3FE,
		DirectoryLoadingError = 0x3FF,
		X937FromSelectionError = 0x400,
		InvalidDBConnectionString = 0x401,
		UnknownError = 0x402,
		ErrorCreatingReturnFile = 0x403,
		TooManyDuplicates = 0x404,
		DatabaseBusy = 0x405,
		MissingVendor = 0x406,
		MissingChannel = 0x407,
		ItemNotFound = 0x408,
		BundleNotFound = 0x409,
		NoReservation = 0x40A,
		MissingItemID = 0x40B,
		SuspectExists = 0x40C,
		ItemNotReserved = 0x40D,
		ItemAlreadyReserved = 0x40E,
		TooManyItemsUpdated = 0x40F,
		ItemNotReleased = 0x410,
		TooManyItemsReleased = 0x411,
		NoDatabaseServer = 0x412,
		NoDatabase = 0x413,
		AccountingSystemIsDown = 0x414,
		ItemAdjustError = 0x415,
		PostingError = 0x416,
		AccountingSystemError = 0x417,
		NoImages = 0x418,
		VerifierNotRunning = 0x419,
		ImageCaptureException = 0x41A,
		CannotLocateCashLetterFormatNameInDB = 0x41B,
		FileAlreadyExists = 0x41C,
		MicrReadError = 0x41D,
		VerifierError = 0x41E,
		Ok = Success, GeneralFailure = Error, CheckMicrReadError = MicrReadError
	}

	/// <summary>
	/// Flag values are powers of two so failures can combine, for example NoAmount | AmountMismatch
	/// is 9. Passed is 0, meaning no flags are set.
	/// </summary>
	[Flags]
	public enum AmountFocus
	{
		[Description("Passed")]
		Passed = 0,
		[Description("No Amount")]
		NoAmount = 1,
		[Description("Amount failed to read")]
		FailedVerify = 2,
		[Description("Amount Confidence Too Low")]
		AmountConfidenceTooLow = 4,
		[Description("Amount does not match input amount")]
		AmountMismatch = 8,
		None = Passed, No_Focus = Passed, AmountConf = AmountConfidenceTooLow,
		Amount = NoAmount, Item = FailedVerify, Error = FailedVerify, Duplicate = AmountMismatch
	}

	/// <summary>
	/// Types of status a batch can have during its lifecycle
	/// </summary>
	public enum BatchStatus
	{
        /// <summary>
        /// Batch is in the proccess of being loaded and cannot be changed by an operator
        /// </summary>
        [Description("Loading")]
        NoStatus,
        /// <summary>
        /// Batch can be changed and released to verifiers
        /// </summary>
        [Description("Active")]
        Active,
        /// <summary>
        /// Batch has had all items verified by an operator and the Accounting System has not finishd calculation the results of verification entered
        /// </summary>
        [Description("Complete")]
        Complete,
        /// <summary>
        /// Between Complete and Closed.
        /// </summary>
        [Description("Approved")]
        Approved,
		/// <summary>
		/// Batch has been approved and the results have been saved to the accounting system
		/// </summary>
		[Description("Closed")]
		Closed
	}

    /// <summary>
    /// Types of batches. Determines how source documents are verified.
    /// </summary>
    public enum BatchType
    {
        /// <summary>
        /// Standard batch type whose source documents need to be verified
        /// </summary>
        [Description("Standard batch")]
        Standard,
        /// <summary>
        /// Batch type whose source documents are not financial documents and need no verification
        /// </summary>
        [Description("Hold batch")]
        Hold,
        /// <summary>
        /// Batch type whose source documents need to be verified but as an additional control, the total amount of verified documents is input by the operator to ensure the images match source documents
        /// </summary>
        [Description("Virtual batch")]
        Virtual
    }

	public enum BatchOrderBy
	{
		CreateDateAscending,
		CreateDateDescending,
		BatchTypeHoldVirtualStandard,
		StatusAscending,
		BatchTypeHoldOnTop
	}

	public enum CalculationStatus
	{
		NotCalculated,
		Calculated,
		InProcess
	}

	public enum CashEquivalentType
	{
		[Description("None")]
		NotCashEquivalent,
		[Description("Money Order")]
		MoneyOrder,
		[Description("Cashier's Check")]
		CashiersCheck,
		[Description("Bank Check")]
		BankCheck
	}

	public enum CropImageMode
	{
		AmpLib,
		AmpImage,
		AmpImagePrepare,
		AmpImagePreCrop
	}
}
