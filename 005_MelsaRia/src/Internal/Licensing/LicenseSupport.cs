/*
 * Fixes the numeric codes and the one interop structure shared with an unmanaged licensing layer:
 * license value slots, feature and product codes, availability and result codes, and the options
 * passed on open. Many enums count up implicitly, so inserting or reordering members shifts every
 * later value.
 */
using System;
using System.Runtime.InteropServices;

namespace MelsaRia.Internal.Licensing
{
    internal enum LM_NVAL : int
    {
        /// <summary>
        /// Shares 1 with MAINFeatures, so the two names are the same slot, and converting 1 back to
        /// text may give either name.
        /// </summary>
        AMPFeatures = 1,

        MAINFeatures = 1,
        OEMFeatures = 2,
        LSFeatures = 3,
        PRIVATEFeatures = 4,
        RES3 = 5,
        SERIAL = 6,
        EXP_COUNT = 7,
        EXP_LIMIT = 8,
        LAN_COUNT = 9,
        LAN_LIMIT = 10,
        INSTALL_COUNT = 11,
        INSTALL_LIMIT = 12,
        /// <summary>
        /// 12 + 1 = 13, so an array of this length can be indexed directly by these values, with
        /// slot 0 unused.
        /// </summary>
        MAX_LM_NVALS /* 13 */= INSTALL_LIMIT + 1,
    }

    #region LM BINDINGS  
    #region DO NOT CHANGE LENGTHS OF THESE VALUES: THERE IS SIZE COUPLING WITH ENGINE...  
    internal enum LM_DVAL : uint
    {
        /// <summary>
        /// Counts up from 1 and ends at DirDateTime = 6.
        /// </summary>
        ExpireDateSoft = 1,
        ExpireDateHard,
        LastUsedTime,
        LastUsedDate,
        LastClickUpdate,
        DirDateTime
    };

    internal enum LM_SVAL : uint
    {
        /// <summary>
        /// Runs from 1 to 10, which makes MAX_LM_SVALS equal to 11.
        /// </summary>
        NicID = 1,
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
    #endregion

    internal enum LM_FEATURE : uint
    {
        LS_SPEED1 = 5,
        LS_SPEED2,
        LS_SPEED3,
        LS_SPEED4,
        LS_SPEED5
    };

    /// <summary>
    /// "Available Licenses"
    /// </summary>
    internal enum LicAvailability
    {
        Available,
        AvailableWithWarning,
        NotAvailable,
    }

    internal enum LicenseType
    {
        Roaming = 0,
        Registry = 1,
        NumTypes = 2
    }

    internal enum SF : uint
    {
        /// <summary>
        /// Counts up from 28, so Level8 is 31.
        /// </summary>
        Level1 = 28,
        Level2,
        Level4,
        Level8
    }

    #region structures ------------
    /// <summary>
    /// Each of the 19 fields is four bytes: int-based enums, Int32s, and bools marshaled as Win32
    /// BOOL. The block is therefore 76 bytes with no padding, and its field order must not change.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct LMOpenOptions
    {
        internal LicProductCode nProductCode;
        internal LicenseType eType;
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
        /// Reserved slots hold the offsets of later fields fixed; removing one shifts bLicMgr and
        /// every field after it.
        /// </summary>
        internal Int32 nReserved3;
        internal Int32 nReserved4;
        [MarshalAs(UnmanagedType.Bool)]
        internal bool bLicMgr;
        [MarshalAs(UnmanagedType.Bool)]
        internal bool bInUserRegistry;
        internal Int32 nReserved7;
        internal Int32 nReserved8;
        internal Int32 nReserved9;
        internal Int32 nReserved10;
        internal Int32 nReserved11;
        internal Int32 nReserved12;
    }
    #endregion
    /// <summary>
    /// Values are explicit; 18, 21 and 26 have no name, so casting those numbers gives an unnamed
    /// member.
    /// </summary>
    internal enum X9_Feature : int
    {
        E13B = 0,
        Server = 1,
        Class1 = 2,
        Class2 = 3,
        Class3 = 4,
        Class4 = 5,
        Class5 = 6,
        IMGREPAIR = 7,
        MICRVERIFY = 8,
        MICRBATCH = 9,
        FLDPARSE = 10,
        BAR39 = 11,
        X9SORT = 12,
        X9RCC = 13,
        AmplibAccess = 14,
        BARDM = 15,
        PDFOUT = 16,
        CickMode = 17,

        X937 = 19,
        X9EDIT = 20,

        X9180 = 22,
        X9TiffQualify = 23,
        EndorseEdit = 24,
        AMC = 25,
        VMOK = 27,
    }
    #endregion

    internal enum LicProductCode : int
    {
        /// <summary>
        /// AmpLib and Amplify are both 101.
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
        AmpWeb = 111,
    }

    internal enum LicResult : int
    {   // NOTE: BE ADVISED if LicMgr's Framework and client are
        //    different versions these may become misaligned
        Success,
        Error,

        /// <summary>
        /// Sits at 18, between Error = 1 and Start = 1000; every member after Start counts up one
        /// each from 1000.
        /// </summary>
        Invalid_LFHANDLE = /*0x12*/ 18,

        Start = 1000,
        ServerDirInvalid,
        ServerLicenseRequired,
        /// <summary>
        /// Members sharing a line still step by one: Registry is 1003 and NicOrDiskIDRequired is
        /// 1004.
        /// </summary>
        Registry, NicOrDiskIDRequired,
        NicRequired,
        MachineLicenseMismatch,

        LicenseExpired,

        VirtualMachineNotAllowed,
        RoamingLicenseNotAllowed, RoamingLicenseRequired, InvalidDateTime,
        ServerDirLicenseMismatch, UNCServerDirRequired, Exception, FileRootInvalid,
        LicenseFileInvalid, ServerDirNotSet, ServerDirNoAccess,
        ServerDirNotWritable, ServerDirDoesNotExist,
        /// <summary>
        /// MultipleInstancesNotAllowed is 1021; the last member, RegistryIsLicenseServer, is 1026.
        /// </summary>
        MultipleInstancesNotAllowed,
        CannotAddProcess,
        TerminalServicesNotAllowed,
        RoamingNotRoamable,
        RoamingNotInteractive,
        RegistryIsLicenseServer
    }
}
