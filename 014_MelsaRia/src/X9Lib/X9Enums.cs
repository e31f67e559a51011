namespace MelsaRia.X9Lib
{
    /// <summary>
    /// Result codes of the SDK and of the native Ax9Lib. Names that share a value are the aliases
    /// the callers use. 24, 132, 138, 150, 151, 152 and 156 are the numbers the qualifier code tests
    /// directly. Codes from MinorWarning_First to MinorWarning_Last are warnings.
    /// </summary>
    public enum X9Result
    {
        Success = 0, Ok = 0, OK = 0, NoError = 0, IOP_RESULT_SUCCESS = 0, eX9Success = 0,
        X9_RESULT_NORMAL_COMPLETION = 0, OCLR_OK = 0,
        Error = 1,
        InvalidArgument = 2,
        FileOrDirDoesNotExist = 3,
        WorkingDirectoryNotSet = 4,
        AuxillaryFileNotSet = 5,
        ItemNotFound = 6,
        ImageNotFound = 7,
        InputDataTooLong = 8,
        ExceptionError = 9,
        NotImplemented = 10, OCLR_NOIMPLEMENT = 10,
        FunctionNotAvailable = 11,
        MissingAx9LibDLL = 12,
        MissingDll = 13,
        NetFileAccessError = 14,
        FileAccessError = 15,
        CsvSourceFormatError = 16,
        DataProcessingError = 17,
        InvalidMicr = 18,
        MicrFieldsNotSet = 19,
        ReturnReasonInvalid = 20,
        ReturnReasonTooLong = 21,
        /// <summary>The input file can't be opened.</summary>
        ERR_A_FILE = 22,
        /// <summary>The output file can't be created.</summary>
        ERR_B_FILE = 23,
        IOError = 24,
        ERR_V_X9OUTPUT = 25,
        LicenseRequired = 26,
        SystemIsNotLicensed = 27,
        QualifierMandatoryFieldNotFound = 28,
        QualifierValidationFailure = 29,
        ImageFailsX9ConformanceRule = 30,
        FileFailsX9ConformanceRule = 31,
        MinorWarning_First = 100,
        FieldDefAlreadySet_SameValue = 100,
        FieldDefAlreadySet_ReplaceValue = 101,
        eX9FileRecordsNotFound = 102,
        eX9RecordsFound = 103,
        UseSource61InsteadOfDest61 = 104,
        UseSource68InsteadOfDest68 = 105,
        BadRecord61_TraitsMismatch = 106,
        IOP_RESULT_DATA_ERROR = 107,
        IOP_RESULT_99_SYNC = 108,
        IOP_RESULT_99_INVALID_REC6X = 109,
        IOP_RESULT_99_INVALID_REC7X = 110,
        NonConforming = 132,
        X91_conversion_error_unable_to_balance_but_complete = 138,
        X91_conversion_success_with_nonprintable_bad_data_in_field_removed = 150,
        X91_Warning_IAC_not_a_legal_value_for_encoding = 151,
        X91_conversion_error_unable_to_balance_and_incomplete = 152,
        InvalidCharsInSourceFile = 156,
        MinorWarning_Last = 159,
        /// <summary>The qualification's file type test: the encoding or byte order is not the one expected.</summary>
        WrongFileType = 161,
    }

    /// <summary>Qualifier correction results (the X91 results by their correction names).</summary>
    public enum X9Code
    {
        x9CorrectXtdAuxOnusError = 138,
        x9CorrectUnprintable = 150,
        x9CorrectNonConform = 151,
        x9CorrectNotBalance = 152,
    }

    /// <summary>The numbers X9Qualifier passes (CommandLineMode: EBCDIC 1, anything else 2).</summary>
    public enum X9CharType
    {
        Unknown = 0, unknown = 0,
        Ebcdic = 1, EBCDIC = 1, IOP_FIELD_EBCDIC = 1,
        Ascii = 2, ascii = 2, X9Ascii = 2, IOP_FIELD_ASCII = 2,
    }

    /// <summary>The numbers X9Qualifier passes (CommandLineMode: Intel 1, anything else 2).</summary>
    public enum X9ByteOrder
    {
        Unknown = 0, unknown = 0,
        Intel = 1, LittleEndian = 1, IOP_INTEL = 1,
        Motorola = 2, MSB = 2, BigEndian = 2, IOP_MOTOROLA = 2,
        NoPreference = 3,
    }

    public enum X9TotalingScheme { Default = 0, Include = 1, Exclude = 2, Auto_Man = 3, Man_Auto = 4 }

    public enum X9YesNoOrDefault { Default = 0, No = 1, YesJpeg = 2 }

    /// <summary>What the progress callback answers: the native code stops on Stop only.</summary>
    public enum X9ProgressStatus
    {
        Unknown = -1, X9_STATUS_UNKNOWN = -1, x9Uninitialized = -1,
        Go = 0, Continue = 0,
        Stop = 1, CancelOperation = 1,
        InProgress = 2,
        StatusPending = 3,
        progressstat_notimplemented = 4,
        x9ProgressOEMCommandLine = 5,
    }

    public delegate X9ProgressStatus X9ProgressDelegate(int totalItems, int currentItem, string description);

    public enum X9Record68Format { Default937 = 0 }

    public enum X9SortOrder { None = 0, Ascending = 1, Descending = 2 }

    public enum X9VerifyMode { Default = 0 }

    public enum X9CorrectType { Default = 0 }

    public enum X9EndorseType { Default = 0, Canadian = 1 }

    public enum X9ImageFileNameFormat { Default = 0 }

    public enum AddendumUsage { Default = 0, First = 1 }

    /// <summary>Which record 28 layout Record28Factory builds.</summary>
    public enum Record28Type { Dstu937 = 0 }

    /// <summary>Licence product codes (the same numbers as the licence manager's).</summary>
    public enum LicProductCode
    {
        AmpLib = 101, Amplify = 101,
        OEM = 103,
        Ax9Lib = 104,
        XipPrint = 105,
        AmpLibOEM = 106,
        LicenseServer = 107,
        AmpSql = 108,
        Ax9LibOEM = 109,
        X9Qualifier = 110,
        AmpWeb = 111,
    }

    public enum LicAvailability { Available, AvailableWithWarning, NotAvailable }

    /// <summary>The AmpLib (imaging) licence tier X9Qualifier derives from GetLicenseEx (0/1/2/4/8/16): 16 is the full tier (MICR).</summary>
    public enum LicAMPLibrary { AMPLib = 16 }
}
