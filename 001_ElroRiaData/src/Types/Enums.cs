using System;
using System.ComponentModel;

namespace ElroRia.Data.Types
{
    /// <summary>
    /// Members take values by position from 0, so a new stage added anywhere but the end changes
    /// the number of every stage after it.
    /// </summary>
    public enum FileBuildProgress
    {
        Building,
        BuildingComplete,
        Formatting,
        FormattingComplete,
        Moving,
        NsfComplete,
        MergeComplete,
        BuildError,
        FinalBuildComplete,
        PostingFileComplete,
        FormattingFailed,
    }

    public enum RecognitionModes
    {
        [Description("Mixed")]MixedMode,
        [Description("Remittance")]Remittance,
        [Description("Camera")]Camera,
        [Description("Page Scanner")]PageScanner,
        [Description("Check Scanner")]CheckScanner,
        [Description("Custom")] Custom,
        [Description("Requires Verify Confirmation")] RequiresVerifyConfirmation
    }

    public enum CurrencyType
    {
        /// <summary>
        /// NotSet sits at -1, so USD takes 0 and is the default of an uninitialised CurrencyType,
        /// not NotSet.
        /// </summary>
        [Description("Not set")]NotSet = -1,
        [Description("US")] USD,
        [Description("Canadian")] CAD,
        [Description("Foreign")] Foreign,
        /// <summary>
        /// MXN follows on as 3; appending keeps the earlier stored values, while inserting above it
        /// shifts them.
        /// </summary>
        [Description("Mexican")]MXN,
    }

    public enum ForeignItemsType
    {
        [Description("Not Foreign Item")]NotForeignItem,
        [Description("Foreign Item")]ForeignItem,
    }

    /// <summary>
    /// Master list of item status values
    /// </summary>
    public enum ItemStatus
    {
        /// <summary>
        /// The explicit numbers are the stored status values, so changing one alters how existing
        /// items read back.
        /// </summary>
        [Description("No status")]NoStatus = 0,
        [Description("Captured")] Captured = 1,
        [Description("Waiting for Review")]WaitingForReview = 2,
        [Description("Waiting to be written to cash letter file")]ReadyForExport = 3,
        /// <summary>
        /// The member name and its display text differ; the code matches on Exclusion while screens
        /// show "Reject".
        /// </summary>
        [Description("Reject")]Exclusion = 4,
        [Description("Finished processing and written to cash letter file")]ExportComplete = 5
    }

    public enum ItemStatusReason
    {
        Standard = 0,
        Ingest = 1,
        User = 2,
        CompletedIclFile = 3,
        MarkedForRescan = 4,
        IclFormatUnknown = 5,
        ErrorFocusReset = 6,
        ItemWasRescanned = MarkedForRescan,
    }

    public enum ItemType
    {
        [Description("check")]Check = 0,
        [Description("coupon")]Coupon = 1,
        [Description("non check")]NonCheck = 2,
        [Description("envelope")]Envelope = 3
    }

    public enum ItemOrderBy
    {
        /// <summary>
        /// Zero is the default of an uninitialised ItemOrderBy, so the default sort is review
        /// order.
        /// </summary>
        ReviewOrder, //MUST BE ZERO(0)
        Amount,
        CARConf,
        Sequence,
        Routing,
        Account,
        CheckNum,

        MicrConf,

        /// <summary>
        /// Members from here on number on from the one above, so an insertion earlier in the list
        /// shifts every later stored value.
        /// </summary>
        DuplicateSequence,
        ReviewUser,
        CouponOrder, //#1093 coupons pay in order
        ItemType, //For RPC only
    }

    public enum ItemSubType
    {
        [Description("Foreign Item")]ForeignItem,
        [Description("Money Order")]MoneyOrder,
        [Description("Cashier Check")]CashierCheck,
    }

    public enum ItemWebOrderBy
    {
        /// <summary>
        /// Zero is the default of an uninitialised ItemWebOrderBy, so the default sort is review
        /// order.
        /// </summary>
        ReviewOrder, //MUST BE ZERO(0)
        Amount
    }

    public enum Justification
    {
        [Description("left")]Left,
        [Description("center")]Center,
        [Description("right")]Right,
        left = Left, center = Center, right = Right
    }

    /// <summary>
    /// Stored procedures have a lot of logic that depends on these numeric enums.
    /// Only set NegativeIds to negative values.
    /// </summary>
    public enum NegativeId
    {
        /// <summary>
        /// Every member must stay negative, so these can never clash with a valid positive id
        /// returned in the same result.
        /// </summary>
        EmptyId = -1,
        DuplicateKey = -2,
        ForeignKey = -3,
    }

    public enum Orientation
    {
        [Description("vertical")] Vertical = 0,
        [Description("horizontal")] Horizontal = 1,
        vertical = Vertical, horizontal = Horizontal
    }

    public enum SendBackType
    {
        [Description("Not Send Back")]NotSendBack,
        [Description("Send Back")]SendBack
    }

    public enum SettingDataType
    {
        String,
        Boolean,
        Integer,
        Decimal,
        DateTime,
        Time,
        Enum
    }

    public enum SystemProduct
    {
        Lockbox,
        Mobile,
        ElroRia,
        X9Rpc,
    }

    /// <summary>
    /// A sub product is a product solution that we sell as an option in our Solutions tab.
    /// </summary>
    public enum SystemSubProduct
    {
        /// <summary>
        /// Numbering starts at 1, so a default of 0 is not a defined sub product.
        /// </summary>
        Mobile1 = 1,
        Mobile2 = 2,

        LockboxStandard = 3,
        HostedLockbox = 4,
        MobileStandard = 5,
        ElroRiaStandard = 6,
        X9RpcStandard = 7,
    }

    public enum TaskQueueType
    {
        ExportQueue = 1,
        /// <summary>
        /// PurgeQueue, ExportQueue and Queue1 share the value 1, and ImageFileLoadQueue shares 2
        /// with Queue2, so converting a number back to a name or calling ToString can return any of
        /// the aliases; compare by value, not by name.
        /// </summary>
        PurgeQueue = 1,
        ImageFileLoadQueue = 2,
        Queue1 = 1,
        Queue2 = 2,
        Queue3 = 3,
        Queue4 = 4,
        Queue5 = 5,
    }

    public enum TransactionDefinedByType
    {
        [Description("File")] ByFile = 0,
        [Description("Envelope Last")] ByEnvelopeLast = 1,
        [Description("Check First")] ByCheckFirst = 2,
    }

    /// <summary>
    /// Flag values combine with bitwise OR, so a transaction with image and amount exceptions holds
    /// 2 | 8 = 10; test one condition with HasFlag or a mask, never with equality.
    /// </summary>
    [Flags]public enum TransactionStatus
    {
        /// <summary>
        /// NoErrors is 0, so HasFlag(NoErrors) is true for every value; check for no errors by
        /// comparing with 0.
        /// </summary>
        [Description("No errors or exceptions")]NoErrors = 0,
        [Description("No checks found")]NoCheck = 1,
        [Description("Image (IQA) exceptions")]ImageExceptions = 2,
        [Description("Micr exceptions")]MicrExceptions = 4,
        [Description("Amount exceptions")]AmountExceptions = 8,
        [Description("Error exceptions")]ErrorExceptions = 16
    }

    /// <summary>
    /// Specifies how to control access to a section.
    /// </summary>
    public enum SectionAccess
    {
        /// <summary>
        /// Any user may access the Section.
        /// </summary>
        Unlimited,

        /// <summary>
        /// The first person to access a section will gain control over it. Only this user may access the section until it is released. Other users will be rejected.
        /// </summary>
        Limited,

        /// <summary>
        /// This is reserved for sections that cannot be accessed by anyone due to data corruption or some other reason.
        /// </summary>
        Isolated,

        /// <summary>
        /// Access is based on the group in which the section is organized. If the first user organizes the section into a group, only that group will have access to it after that. Other users that attempt to access the section will be rejected.
        /// </summary>
        Group,

        /// <summary>
        /// No user may access the section (the default access when sections are disabled).
        /// </summary>
        Lockout
    }

    /// <summary>
    /// Indicates how long each Export thread (user) should run. The user can be configured with a set amount of time and/or number of Lockboxes.
    /// </summary>
    public enum ReservationType
    {
        /// <summary>
        /// System will not stop processing for a certain number of lockboxes.
        /// </summary>
        NoRequirement,

        /// <summary>
        /// System will stop processing if the thread is processing more than the configured amount of time and/or number of lockboxes.
        /// </summary>
        RequireReservation,

        /// <summary>
        /// System will stop processing when the configured amount of time has been exceeded.
        /// </summary>
        RequireNoReservation,
    }

    public enum ImageInputTypes
    {
        [Description("Front Images Only")]FrontImagesOnly,
        [Description("Sequential Images")]SequentialImages,
        [Description("Different Image Names")]DifferentImageNames,
        /// <summary>
        /// Values jump from 2 to 4 here, so 3 maps to no member; numbers stored for this setting
        /// stay fixed only if explicit values are kept when inserting entries.
        /// </summary>
        [Description("Multipage Front and Back Pairs")]MultipageFrontBack = 4,
        [Description("Multipage Front Only")]MultipageFrontOnly = 5,
        [Description("Multipage Front and Back With Non-check documents")]MultipageFrontBackWithDocuments = 6,
    }

    /// <summary>
    /// Each failure reason holds its own bit, so one image can carry several, for example TooDark |
    /// RearMissing = 2 | 32 = 34.
    /// </summary>
    [Flags] public enum ImageFocus
    {
        /// <summary>
        /// Passed is 0, so it only holds when no failure bit is set.
        /// </summary>
        [Description("Passed")]Passed = 0,
        [Description("Cannot Generate Compliant Image")]CannotGenerateCompliantImage = 1,
        [Description("Too Dark")]TooDark = 2,
        [Description("Too Light")]TooLight = 4,
        [Description("Incorrect Size")]NotSize = 8,
        [Description("Front Image Missing")]FrontMissing = 16,
        [Description("Rear Image Missing")]RearMissing = 32,
        [Description("General IQA Exception")]IqaException = 64,
        None = Passed, No_Focus = Passed, Image = IqaException, AmpLibImageTooDark = TooDark, AmpLibImageTooLight = TooLight,
        AmpLibImageNotSize = NotSize, AmpLibImageFrontMissing = FrontMissing, AmpLibImageRearMissing = RearMissing
    }

    [Flags] public enum MicrFocus
    {
        [Description("Passed")]Passed = 0,
        /// <summary>
        /// There is no member with value 1, so a stored MicrFocus of 1 shows as the bare number 1
        /// when formatted, not as a name.
        /// </summary>
        [Description("Micr Amount does not match input amount")]AmountMicrMismatch = 2,
        [Description("Micr not valid")]MicrNotOk = 4,
        [Description("Micr Confidence Too Low")]MicrConfidenceTooLow = 8,
        [Description("Micr read does not match input micr")]AmpMicrDoesNotMatchInputMicr = 16,
        None = Passed, No_Focus = Passed, Amount = AmountMicrMismatch,
        MicrRead = MicrNotOk, MicrLine = MicrConfidenceTooLow, DuplicateMicrLineFields = AmpMicrDoesNotMatchInputMicr
    }

    /// <summary>
    /// A combined value such as Duplicate | MissingData = 1 | 16 = 17 formats as "Duplicate,
    /// MissingData"; new reasons need the next unused power of two.
    /// </summary>
    [Flags] public enum ErrorFocus
    {
        [Description("Passed")]Passed = 0,
        [Description("Duplicate (acct, amount, rt, check#)")]Duplicate = 1,
        [Description("Duplicate in Current Batch")]DuplicateInCurrentBatch = 2,
        [Description("Coupon Account Missing")]CouponAccountMissing = 4,
        [Description("Coupon Out of Order")]CouponOutOfOrder = 8,
        [Description("Missing Data")]MissingData = 16,
        [Description("Stale (captured, not confirmed)")]Stale = 32,
        [Description("Account Missing")]AccountMissing = 64,
        None = Passed, No_Focus = Passed, CouponErrors = CouponAccountMissing
    }

    /// <summary>
    /// Use in ImageFiles.vb to generate the list of supported and unsupported image file types.
    /// Currently TIFF is the only supported format others can be read.
    /// Add any particular file types as desired. For example
    /// if we should find we want to support bmp or gif later on then we can
    /// implement EncodeBitmap and convert the input file to a tiff but keep the original.
    /// </summary>
    public enum ImageFormatTypes
    {
        /// <summary>
        /// Tiff is 0 and Unsupported is last; a new format inserted before Unsupported changes its
        /// number.
        /// </summary>
        [Description("tiff")]Tiff,
        [Description("png")]Png,
        [Description("jpg")]Jpg,
        [Description("bmp")]Bmp,
        [Description("pdf")]Pdf,
        Jpeg = Jpg,
        [Description("Unsupported")]Unsupported
    }

    public enum ViewNames
    {
        [Description("front")]FrontView,
        [Description("back")]BackView,
        RearView = BackView,
    }

    public enum ICLEndorsementType
    {
        None,
        Vertical,
        Horizontal
    }

    public enum ImageSource
    {
        [Description("Directory Input")]DirectoryInput,
        [Description("Csv List Input")]CsvListInput,
        [Description("Scanner")]Scanner
    }

    public enum IclFormatType
    {
        /// <summary>
        /// Explicit values keep each bank layout's stored number fixed when entries are added.
        /// </summary>
        [Description("Standard")]Standard = 0,
        [Description("Wells Fargo")]Wells = 1,
        [Description("BMO")]BMO = 2,
        [Description("Credit For Each Item")]CreditForEachItem = 3,
        [Description("Fiserve")]Fiserve = 4,
        [Description("Umpqua")]Umpqua = 5,
        [Description("UMB")]UMB = 6,
        [Description("USBank")]USBank = 7,
        [Description("Fixed")]Fixed = 8,
    }
}
