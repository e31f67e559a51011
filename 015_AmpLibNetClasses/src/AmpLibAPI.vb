' Declares the named status codes and option values for a native imaging library, plus the Declare
' bindings through which .NET code calls that library's exports in AMPLIB.DLL and AMPLIB64.DLL.
' The exports cover work-image lifetime, pixel access, conversion, file and buffer I/O, MICR, OCR
' and barcode reading, scanning, licensing and EXIF reading. Each library export is declared once
' per DLL under the same alias, and neither Declare checks bitness. A caller must therefore use
' the form whose DLL matches the process, because a 64-bit process cannot load a 32-bit DLL and a
' 32-bit process cannot load a 64-bit one. Most image calls take a work-image handle as an IntPtr
' that a create call filled in. Option Strict Off lets implicit narrowing conversions through at
' compile time, so out-of-range values only fail at run time.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

Partial Public Class AmpLibAPI

    ''' <summary>
    ''' Zero is the one success value, and every other ampERR_ value is positive. The numbering has
    ''' gaps (2, 5 and 7 to 9 are absent, for example), so a returned code that is not in this table
    ''' has no name here. Some values carry two names, so code that maps codes back to names has to
    ''' decide which name it reports.
    ''' </summary>
    Public Const ampERR_SUCCESS As Integer = 0 ' success
    ''' <summary>
    ''' The codes from here down run upward but not evenly, so they cannot index a dense array by
    ''' position. A lookup keyed by code has to use a dictionary, or an array sized to the largest
    ''' code plus one.
    ''' </summary>
    Public Const ampERR_NOMEM As Integer = 1 ' insufficient memory
    Public Const ampERR_NOIMAGE As Integer = 3 ' no image loaded, primary or secondary
    Public Const ampERR_DUPL As Integer = 4 ' duplicate lock/unlock
    Public Const ampERR_NOTPRIMARY As Integer = 6 ' not primary buffer
    Public Const ampERR_TOOMANYTASKS As Integer = 10 ' too many process tasks
    Public Const ampERR_INTERNAL As Integer = 11 ' internal error, insufficient dvc storage
    Public Const ampERR_IMGBOUND As Integer = 12 ' image goes beyond limits
    Public Const ampERR_IMGMETRIC As Integer = 13 ' invalid metric parameters ( ampCopySubImage )
    Public Const ampERR_WINAPI As Integer = 14 ' windows call error n
    ''' <summary>
    ''' A bad handle is reported as its own code rather than as ampERR_CALLERR (19), so a caller can
    ''' tell a stale or wrong IntPtr apart from a wrong argument.
    ''' </summary>
    Public Const ampERR_BADHANDLE As Integer = 15 ' invalid image handle usage
    Public Const ampERR_INT As Integer = 16 ' "integrity" error
    Public Const ampERR_CALLERR As Integer = 19 ' call error/invalid usage
    Public Const ampERR_NOSIZE As Integer = 20 ' no matching dib size exists
    Public Const ampERR_NOXOP As Integer = 21 ' xops not loaded
    Public Const ampERR_INCOMPAT As Integer = 22 ' object header mismatch
    Public Const ampERR_BADFILENAME As Integer = 23 ' invalid filename
    Public Const ampERR_IO As Integer = 24 ' I/O error
    Public Const ampERR_NOTRACE As Integer = 25 ' no trace with countw > 0
    Public Const ampERR_CTYPE As Integer = 26 ' invalid ctype
    Public Const ampERR_TIFF As Integer = 27 ' invalid tiff file
    Public Const ampERR_TAGMISSING As Integer = 28 ' required tag missing
    Public Const ampERR_IMAGEORG As Integer = 29 ' major image inconsistent origins
    Public Const ampERR_NOTENABLED As Integer = 30 ' function disabled, see install notes
    Public Const ampERR_TIFFOPEN As Integer = 31 ' tiff file open error
    Public Const ampERR_TIFIMGNOTFND As Integer = 32 ' image not found
    ''' <summary>
    ''' Has the same value, 32, as ampERR_TIFIMGNOTFND, so both names match the same return. In a
    ''' Select Case that lists them in separate Case branches, only the first of those branches is
    ''' ever reached.
    ''' </summary>
    Public Const ampERR_IMGNOTFND As Integer = 32 ' image not found new name
    Public Const ampERR_TIFDIRREAD As Integer = 33 ' tiff directory read error
    Public Const ampERR_KDY As Integer = 34 ' invalid kdy value
    Public Const ampERR_ASSERTION As Integer = 35 ' warning - programming error
    Public Const ampERR_NOREGION As Integer = 36 ' region undefined or absent
    Public Const ampERR_BADIMGMODE As Integer = 37 ' Bad or wrong image mode
    Public Const ampERR_INVRES As Integer = 40 ' invalid curkdy value
    Public Const ampERR_INVPAGE As Integer = 41 ' invalid page number or not found
    Public Const ampERR_INVOPER As Integer = 42 ' invalid operation for crtype
    Public Const ampERR_INVMODE As Integer = 43 ' invalid imode value
    Public Const ampERR_INVSCALE As Integer = 46 ' invalid scale value
    ''' <summary>
    ''' ampERR_INVARG (47), ampERR_CALLERR (19) and ampERR_PARAMETER (164) are three distinct
    ''' values, so a check for a bad argument that tests only one of them misses the other two.
    ''' </summary>
    Public Const ampERR_INVARG As Integer = 47 ' invalid function argument
    Public Const ampERR_CREATEF As Integer = 48 ' cannot create new file
    Public Const ampERR_TRIM As Integer = 49 ' obsolete
    Public Const ampERR_NOFILESPEC As Integer = 51 ' filespec not contained in Ipath
    Public Const ampERR_NOINDEX As Integer = 52 ' error fopening index file
    Public Const ampERR_HUGE As Integer = 53 ' huge file handling invalid or disabled
    Public Const ampERR_CLIPBOARDEMPTY As Integer = 54 ' windows clipboard was empty
    Public Const ampERR_GENERAL As Integer = 55 ' general code in conversions
    Public Const ampERR_DOWNLOAD As Integer = 56 ' line download error (optika)
    Public Const ampERR_PRINTFAIL As Integer = 60 ' print operation failed
    Public Const ampERR_BADTAG As Integer = 62 ' incorrect or invalid tiff tag
    Public Const ampERR_INVTIFF As Integer = 64 ' corrupt tiff file structure
    ''' <summary>
    ''' Has the same value, 64, as ampERR_INVTIFF just above, so a test for either name also catches
    ''' the other.
    ''' </summary>
    Public Const ampERR_INVHDR As Integer = 64 ' invalid header
    Public Const ampERR_PRSCALE As Integer = 65 ' insufficient scale pattern storage
    Public Const ampERR_SRCDST As Integer = 66 ' invalid car info at src, dst coords
    Public Const ampERR_TIMEOUT As Integer = 67 ' dvcInitiateTimeout() occurred
    Public Const ampERR_CALLBACK As Integer = 68 ' callback module error
    Public Const ampERR_APPLOCK As Integer = 69 ' cannot lock application
    Public Const ampERR_VERSION As Integer = 70 ' dvc version error
    Public Const ampERR_FTYPE As Integer = 71 ' invalid ftype
    Public Const ampERR_IX As Integer = 72 ' image index error
    Public Const ampERR_MARGINS As Integer = 73 ' print margin error
    Public Const ampERR_TAGEXISTS As Integer = 74 ' tag already present
    Public Const ampERR_OPTIKA As Integer = 75 ' "deadly" optika error
    Public Const ampERR_FILEFMT As Integer = 76 ' unsupported file format
    Public Const ampERR_NOENSIGNS As Integer = 83 ' ENSIGN API not found
    Public Const ampERR_MODCABADRECID As Integer = 84 ' set resolution bad record ID
    Public Const ampERR_MODCANOIBMMMR As Integer = 85 ' MMR decoder not available
    Public Const ampERR_MODCABADCOMP As Integer = 86 ' bad compression type
    Public Const ampERR_MODCADECOMP As Integer = 87 ' modca decompress error
    ''' <summary>
    ''' Has the same value, 87, as ampERR_MODCADECOMP, so the broader name and the format-specific
    ''' name cannot be told apart after the call returns.
    ''' </summary>
    Public Const ampERR_DECOMPERR As Integer = 87 ' image decompression error
    Public Const ampERR_MODCAFORMAT As Integer = 88 ' bad modca format error
    Public Const ampERR_MODCACOMP As Integer = 89 '  error in compress phase
    ''' <summary>
    ''' Has the same value, 89, as ampERR_MODCACOMP. As with 87 above, the two names are
    ''' interchangeable when compared against a result.
    ''' </summary>
    Public Const ampERR_COMPERR As Integer = 89 ' image compression error
    Public Const ampERR_ALREADYOPEN As Integer = 90 ' file already open
    ''' <summary>
    ''' Codes 91 to 96 split I/O failure into separate cases, while ampERR_IO (24) stays a separate
    ''' value. A handler that only checks 24 misses these six.
    ''' </summary>
    Public Const ampERR_IODISKFULL As Integer = 91 ' io disk full
    Public Const ampERR_IOACCESS As Integer = 92 ' io access denied
    Public Const ampERR_IOTOOMANY As Integer = 93 ' io too many open files
    Public Const ampERR_IOEXISTS As Integer = 94 ' io file exists
    Public Const ampERR_IOHANDLE As Integer = 95 ' io invalid file handle
    Public Const ampERR_IONOSUCH As Integer = 96 ' io no such file
    Public Const ampERR_NOTOPEN As Integer = 98 ' no workbuffer file open
    Public Const ampERR_NOOBJECTS As Integer = 101 ' no active object list
    Public Const ampERR_MISSINGDLL As Integer = 102 ' required dll not found
    Public Const ampERR_MISSINGENTRY As Integer = 103 ' missing function from required dll
    ''' <summary>
    ''' The four license codes 104 to 107 are consecutive, so a range test (code &gt;= 104 And code
    ''' &lt;= 107) groups them. Code 117 (ampERR_WRONGLICENSEFILE) lies outside that range and needs
    ''' its own test.
    ''' </summary>
    Public Const ampERR_SECLICFILE As Integer = 104 ' license file not found
    Public Const ampERR_SECDATEBACK As Integer = 105 ' clock set back error
    Public Const ampERR_SECLICEXPIRED As Integer = 106 ' license expired
    Public Const ampERR_SECLICREQUIRED As Integer = 107 ' license required
    Public Const ampERR_ZEROIMAGE As Integer = 108 ' 'no image' or zero size image
    Public Const ampERR_SCANRESETREQUIRED As Integer = 109 '  camera reset via scanfsm
    Public Const ampERR_SWONLY As Integer = 113 ' 'Windows only' function called for other OS
    Public Const ampERR_NOTPDF As Integer = 114 ''File is not PDF' Not PDF File 
    Public Const ampERR_PDFCODING As Integer = 115 ' PDF format coding error
    Public Const ampERR_StorageLoadErr As Integer = 116 ' One or more Storage Dlls not found
    Public Const ampERR_WRONGLICENSEFILE As Integer = 117 ' species does not compatible with current running mode
    Public Const ampERR_FILEOPENERR As Integer = 118 ' file opening error
    Public Const ampERR_SCANNEROPEN As Integer = 119 ' scanner is connected and initialized
    Public Const ampERR_PAPERSENSE As Integer = 120 ' no paper in hopper or ADF is not ready
    Public Const ampERR_SCANTIMEOUT As Integer = 121 ' timeout occured
    Public Const ampERR_UNKNOWNSCANNER As Integer = 122 ' scanner type is unknown
    Public Const ampERR_SCANPAGEFAIL As Integer = 123 ' camera page read error
    Public Const ampERR_WARPFAIL As Integer = 124 ' image rectification failed
    Public Const ampERR_DMATRIX As Integer = 125 ' data matrix code recognition error
    Public Const ampERR_JBIGHEADER As Integer = 126 ' JBIG header reading error
    Public Const ampERR_JBIGDECOMP As Integer = 127 ' JBIG image decompression error
    Public Const ampERR_ROTATEFAIL As Integer = 128 ' rotate error
    Public Const ampERR_CLICKCOUNT As Integer = 129 ' click count error after camera read
    Public Const ampERR_NOXIP As Integer = 130 '  missing XIP module
    ''' <summary>
    ''' Has the same value, 130, as ampERR_NOXIP on the line above. A returned 130 matches both
    ''' names.
    ''' </summary>
    Public Const ampERR_NOCONTENT As Integer = 130 ' no content found
    ''' <summary>
    ''' The codes jump from 130 to 161 here. ampERR_RESTOOLOW (501) is the largest value, so a table
    ''' indexed directly by code needs 502 slots.
    ''' </summary>
    Public Const ampERR_QUICKRESPONSE As Integer = 161 ' fault detected in algorithm
    Public Const ampERR_AZTECCORE As Integer = 162 ' Aztec error detected in algorithm
    Public Const ampERR_AZTEC As Integer = 163 ' Aztec applicative level error detected
    Public Const ampERR_PARAMETER As Integer = 164 ' Wrong parameter passed to function
    Public Const ampERR_TLSNOPTR As Integer = 201 ' error turning off thread local storage
    ''' <summary>
    ''' The largest status value in this table. Code that clamps or range-checks results must allow
    ''' values up to 501, not just up to the 164 reached before it.
    ''' </summary>
    Public Const ampERR_RESTOOLOW As Integer = 501 ' resolution value is too low for call

    ' invalid return definitions

    Public Const AMPLIB_WRAPPER_EXCEPTION As Integer = 150 ' error code for invalid return

    ' image file types (crType)

    Public Const FC_TIFF As Integer = 0 ' tiff file
    ''' <summary>
    ''' The FC_ values run from 0 to 14 with no gaps, and FC_TIFF is 0, so an Integer that was never
    ''' assigned already reads as TIFF rather than unknown. They are plain indexes, not bits, so
    ''' they are compared with = and never combined with Or.
    ''' </summary>
    Public Const FC_PCX As Integer = 1 ' pcx file
    Public Const FC_RLC As Integer = 2 ' run length coded file
    Public Const FC_VIEWSTAR As Integer = 3 ' viewstar file
    Public Const FC_OPTIKA As Integer = 4 ' optika file
    Public Const FC_NOHEADER As Integer = 5 ' no header file (generic)
    ''' <summary>
    ''' FC_UNKNOWN (6) and FC_INVALID (7) are separate values, so a check for "no usable format" has
    ''' to test both.
    ''' </summary>
    Public Const FC_UNKNOWN As Integer = 6 ' unknown file format
    Public Const FC_INVALID As Integer = 7 ' invalid file type
    Public Const FC_MODCA As Integer = 8 ' MODCA file
    Public Const FC_IOCA As Integer = 9 ' IO Voice file
    Public Const FC_DCX As Integer = 10 ' Intel faxbook file
    Public Const FC_BMP As Integer = 11 ' DIB file
    Public Const FC_PDF As Integer = 12 ' Portable Document File
    Public Const FC_JPEG As Integer = 13 ' Joint Photographic Experts Group
    ''' <summary>
    ''' The highest file-type value, so a range check for a valid FC_ value is 0 to 14 inclusive.
    ''' </summary>
    Public Const FC_JBIG As Integer = 14 ' Joint Bi-Level Image Group

    ' gray level processes flags

    Public Const GRAYLIGHTEN As Integer = 0
    ''' <summary>
    ''' The GRAY values are consecutive indexes from 0 to 10, not bit flags, so they cannot be
    ''' combined. For example, GRAYDARKEN Or GRAYREVERSE gives 1 Or 2 = 3, which is GRAYSTRETCH and
    ''' not both steps. To apply several processes, pass them one call at a time, with the
    ''' grayprocess argument of ampGrayProcesses.
    ''' </summary>
    Public Const GRAYDARKEN As Integer = 1
    Public Const GRAYREVERSE As Integer = 2
    Public Const GRAYSTRETCH As Integer = 3
    Public Const GRAYCOMPRESS As Integer = 4
    Public Const GRAYNORMALIZE As Integer = 5
    Public Const GRAYTHRESHOLD As Integer = 6
    Public Const GRAYMILDSHARPEN As Integer = 7
    Public Const GRAYSTRONGSHARPEN As Integer = 8
    Public Const GRAYMILDBLEND As Integer = 9
    ''' <summary>
    ''' The highest gray-process index, so a range check on the argument is 0 to 10.
    ''' </summary>
    Public Const GRAYSTRONGBLEND As Integer = 10

    ' other size constants
    Public Const AMPMAXWIDTH As Integer = 65500

    ' color flags

    Public Const AmpNeutral As Integer = &H0 ' not colored
    ''' <summary>
    ''' VB types an eight-digit hex literal as Integer, so &amp;HFFFFFFFF is stored as -1 and not as
    ''' 4294967295. AmpLight, AmpNeutral and AmpDark are therefore -1, 0 and 1, and a sign test
    ''' (value &lt; 0, = 0, &gt; 0) tells the three apart.
    ''' </summary>
    Public Const AmpLight As Integer = &HFFFFFFFF   ' colored light (-1)
    ''' <summary>
    ''' With AmpLight at -1 and AmpDark at +1, negating one value gives the other, while AmpNeutral
    ''' stays 0 under negation.
    ''' </summary>
    Public Const AmpDark As Integer = &H1           ' colored dark (1)

    ' predefined dib sizes

    Public Const TIDITH64 As Integer = 0 ' 640 x 480 x 1
    ''' <summary>
    ''' TIDITH64, TITHRESH128 and TIDITH16 are the indexes 0, 1 and 2, not sizes. The sizes appear
    ''' only in their trailing comments, so code that needs the width or height has to keep its own
    ''' numbers.
    ''' </summary>
    Public Const TITHRESH128 As Integer = 1 ' 1024 x 1280 x 1
    Public Const TIDITH16 As Integer = 2 ' 640 x 480 x 4
    ''' <summary>
    ''' BC_INVALID is the empty mask, 0. A symbology mask built by Or-ing BC_ bits equals 0 only
    ''' when no symbology was selected.
    ''' </summary>
    Public Const BC_INVALID As Integer = &H0
    Public Const BC_ALL As Integer = &H8000000
    ''' <summary>
    ''' Each symbology below has one bit, from &amp;H1 (bit 0) upward, so a mask combines them with
    ''' Or and tests them with And. For example, BC_3of9 Or BC_128 Or BC_QR = &amp;H1 Or &amp;H10 Or
    ''' &amp;H2000000 = &amp;H2000011. Then (mask And BC_128) &lt;&gt; 0 is True and (mask And
    ''' BC_93) &lt;&gt; 0 is False.
    ''' </summary>
    Public Const BC_3of9 As Integer = &H1
    Public Const BC_CODABAR As Integer = &H2
    Public Const BC_I2of5 As Integer = &H4
    Public Const BC_A2of5 As Integer = &H8
    Public Const BC_128 As Integer = &H10
    Public Const BC_93 As Integer = &H20
    Public Const BC_2of5 As Integer = &H40
    Public Const BC_UPC_A As Integer = &H80
    Public Const BC_UPC_E As Integer = &H100
    Public Const BC_EAN_13 As Integer = &H200
    Public Const BC_EAN_8 As Integer = &H400
    Public Const BC_POSTNET As Integer = &H800
    ''' <summary>
    ''' BC_PDF417 is bit 12 (&amp;H1000 = 4096). The flags above it keep doubling, one bit each.
    ''' </summary>
    Public Const BC_PDF417 As Integer = &H1000
    Public Const BC_PATCH As Integer = &H2000
    Public Const BC_UUC128 As Integer = &H4000
    Public Const BC_BCC32 As Integer = &H8000
    Public Const BC_39_NOSS As Integer = &H10000
    Public Const BC_PLANET As Integer = &H20000
    Public Const BC_DMATRIX As Integer = &H40000
    Public Const BC_FSB As Integer = &H80000
    Public Const BC_MAT25 As Integer = &H100000
    Public Const BC_FSB_AUSN As Integer = &H200000
    Public Const BC_FSB_AUSC As Integer = &H400000
    Public Const BC_39_EXT23 As Integer = &H800000
    Public Const BC_FSB_DK As Integer = &H1000000
    ''' <summary>
    ''' BC_QR is bit 25 (&amp;H2000000 = 33554432), and BC_AZTEC on the next line is bit 26.
    ''' </summary>
    Public Const BC_QR As Integer = &H2000000
    Public Const BC_AZTEC As Integer = &H4000000
    ''' <summary>
    ''' Bit 27, &amp;H8000000 = 134217728, is the highest symbology bit. Every BC_ value fits in a
    ''' positive 32-bit Integer, so no sign-bit handling is needed when masks are built with Or.
    ''' </summary>
    Public Const BC_4STATEUSPS As Integer = &H8000000

    ' OCR definitions

    Public Const ampOCRE13B                 As Integer = &H1        ' optical micr e13b
    ''' <summary>
    ''' Has the same value, &amp;H1, as ampOCRE13B, so the two names select the same font and cannot
    ''' be told apart in a result.
    ''' </summary>
    Public Const ampOCRMICR                 As Integer = &H1        ' new name for e13b
    Public Const ampOCRCMC7                 As Integer = &H2        ' optical cmc7
    ''' <summary>
    ''' &amp;H3 equals ampOCRCMC7 Or ampOCRE13B (&amp;H2 Or &amp;H1), so a bit test such as (x And
    ''' ampOCRCMC7) &lt;&gt; 0 is also True for ampOCRCMC7LINE. These OCR values are compared with =
    ''' unless overlapping matches are wanted.
    ''' </summary>
    Public Const ampOCRCMC7LINE             As Integer = &H3        ' optical cmc7 straight line font
    Public Const ampOCRANUM                 As Integer = &H4        ' alpha numeric ocr-a (numeric subset)
    Public Const ampOCRANUMSPEC             As Integer = &H8        ' ocrs (options)
    ''' <summary>
    ''' &amp;HC equals ampOCRANUM Or ampOCRANUMSPEC (&amp;H4 Or &amp;H8), so this value already
    ''' contains both of those bits.
    ''' </summary>
    Public Const ampOCRAALPHANUM            As Integer = &HC        ' alphanumeric subset (full alphanumeric)
    Public Const ampOCRAALPHANUMSPEC        As Integer = &H10       ' ocrs (options)
    ''' <summary>
    ''' &amp;H14 equals ampOCRAALPHANUMSPEC Or ampOCRANUM (&amp;H10 Or &amp;H4), so a bit test for
    ''' either of those flags also matches ampOCRAEURO.
    ''' </summary>
    Public Const ampOCRAEURO                As Integer = &H14       ' ocra euro limited alphabet
    Public Const ampOCRBNUM                 As Integer = &H20       ' ocr-b numeric subset
    Public Const ampOCRBNUMSPEC             As Integer = &H40       ' ocr-b option commas and spaces
    ''' <summary>
    ''' &amp;H60 equals ampOCRBNUM Or ampOCRBNUMSPEC (&amp;H20 Or &amp;H40), which mirrors how
    ''' ampOCRAALPHANUM is made from its two lower values.
    ''' </summary>
    Public Const ampOCRBALPHANUM            As Integer = &H60       ' OCR-B alpha-numeric subset
    Public Const ampOCRBALPHANUMSPEC        As Integer = &H80       ' OCR-B option commas and spaces
    ''' <summary>
    ''' &amp;HA0 equals ampOCRBALPHANUMSPEC Or ampOCRBNUM (&amp;H80 Or &amp;H20), so this value
    ''' overlaps both of them.
    ''' </summary>
    Public Const ampOCRBEURO                As Integer = &HA0       ' OCR-B euro limited alphabet
    ''' <summary>
    ''' &amp;H100 is above every lower OCR value, which all fit in &amp;HFF. Or-ing it onto any of
    ''' them overlaps nothing, and (x And &amp;HFF) recovers the font part. For example, ampOCRBNUM
    ''' Or ampOCROMNINUM = &amp;H120, and &amp;H120 And &amp;HFF = &amp;H20.
    ''' </summary>
    Public Const ampOCROMNINUM              As Integer = &H100      ' allow all numbers


    ' prepcode definitions
    Public Const SCANFRONTBACK As Short = 0
    ''' <summary>
    ''' SCANFRONTBACK is 0, so a side selector left at its default means both sides. SCANFRONT and
    ''' SCANBACK are the values 1 and 2, not bits.
    ''' </summary>
    Public Const SCANFRONT As Short = 1
    Public Const SCANBACK As Short = 2

    ''' <summary>
    ''' PREPPAGE to PREPDEWRAP (0, 1, 2, 4) look like bit flags, but the values 5, 6 and 7 that
    ''' follow are not single bits. For that reason, these prep codes are compared with = rather
    ''' than tested with And.
    ''' </summary>
    Public Const PREPPAGE As Short = &H0
    Public Const PREPCHECK As Short = &H1
    Public Const PREPCHECKSIDES As Short = &H2
    Public Const PREPDEWRAP As Short = &H4
    ''' <summary>
    ''' 5 equals PREPDEWRAP Or PREPCHECK (4 Or 1). A test such as (code And PREPDEWRAP) &lt;&gt; 0
    ''' is therefore True for PREPCOUPON, PREPCOUPONA (6 = 4 Or 2) and PREPBACK as well.
    ''' </summary>
    Public Const PREPCOUPON As Short = &H5
    Public Const PREPCOUPONA As Short = &H6
    ''' <summary>
    ''' 7 equals PREPCHECK Or PREPCHECKSIDES Or PREPDEWRAP (1 Or 2 Or 4), so every bit test on the
    ''' lower codes also matches PREPBACK. These constants are Short, and passing one where an
    ''' Integer is expected widens it without any loss.
    ''' </summary>
    Public Const PREPBACK As Short = &H7

    ' MICR Repair definitions
    Public Const MAXBLOBCOUNT As Short = 8
    Public Const MAXSTREAKCOUNT As Short = 10

    ''' <summary>
    ''' Each direction flag is 2 raised to its BLOBINDX_ index, going clockwise from north. For
    ''' example, BLOB_SE = &amp;H8 = 2^3 and BLOBINDX_SE = 3, so (1 &lt;&lt; index) turns an index
    ''' into its flag.
    ''' </summary>
    Public Const BLOB_N As Short = &H1 '/* north */
    Public Const BLOB_NE As Short = &H2 '/* northeast */
    Public Const BLOB_E As Short = &H4 '/* east */
    Public Const BLOB_SE As Short = &H8 '/* southeast */
    Public Const BLOB_S As Short = &H10 '/* south */
    Public Const BLOB_SW As Short = &H20 '/* southwest */
    Public Const BLOB_W As Short = &H40 '/* west */
    ''' <summary>
    ''' BLOB_NW = &amp;H80 is the eighth and highest flag. The eight directions together fill one
    ''' byte exactly, so the mask for all of them is &amp;HFF = 255.
    ''' </summary>
    Public Const BLOB_NW As Short = &H80 '/* northwest */
    ''' <summary>
    ''' Indexes run from 0 for north to 7 for northwest, in the same order as the BLOB_ flags. For
    ''' example, BLOBINDX_W = 6 maps to 1 &lt;&lt; 6 = &amp;H40 = BLOB_W.
    ''' </summary>
    Public Const BLOBINDX_N As Short = 0
    Public Const BLOBINDX_NE As Short = 1
    Public Const BLOBINDX_E As Short = 2
    Public Const BLOBINDX_SE As Short = 3
    Public Const BLOBINDX_S As Short = 4
    Public Const BLOBINDX_SW As Short = 5
    Public Const BLOBINDX_W As Short = 6
    ''' <summary>
    ''' The last index, 7, is MAXBLOBCOUNT - 1 (8 - 1), so a loop from 0 to MAXBLOBCOUNT - 1 visits
    ''' every direction exactly once.
    ''' </summary>
    Public Const BLOBINDX_NW As Short = 7

    ''' <summary>
    ''' Win32 GlobalAlloc returns a handle to a global memory block, or zero on failure. dwBytes is
    ''' an Integer, so one block can be at most 2147483647 bytes. For a movable block, the handle is
    ''' not an address until GlobalLock is called on it.
    ''' </summary>
    Private Declare Function GlobalAlloc Lib "kernel32" (ByVal wFlags As Integer, ByVal dwBytes As Integer) As IntPtr
    ''' <summary>
    ''' Returns a usable pointer to the block, or zero on failure. Each successful lock raises the
    ''' block's lock count, and the count drops only through a matching GlobalUnlock.
    ''' </summary>
    Private Declare Function GlobalLock Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr
    ''' <summary>
    ''' Each GlobalUnlock is paired with one earlier GlobalLock. Any pointer obtained from that lock
    ''' stops being valid once the count reaches zero.
    ''' </summary>
    Private Declare Function GlobalUnlock Lib "kernel32" (ByVal hMem As IntPtr) As Integer
    ''' <summary>
    ''' Returns zero on success and returns the handle itself on failure. The block is unlocked
    ''' before it is freed, and neither the handle nor any pointer into the block may be used
    ''' afterwards.
    ''' </summary>
    Private Declare Function GlobalFree Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr

    ''' <summary>
    ''' The new work-image handle comes back through the ByRef IntPtr, so the caller passes a
    ''' variable and reads it only when the returned Integer is ampERR_SUCCESS. MaxWidth and
    ''' MaxHeight are Integers, so the largest dimension that can be passed is 2147483647.
    ''' </summary>
    Private Declare Function ampCreateWorkImage64_DLL Lib "AMPLIB64.DLL" Alias "ampCreateWorkImage" (ByRef pWorkImage As IntPtr, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer) As Integer
    ''' <summary>
    ''' The 32-bit counterpart binds to AMPLIB.DLL. Its signature matches the 64-bit form, so the
    ''' same handle variable works with either form in a process of the matching bitness.
    ''' </summary>
    Private Declare Function ampCreateWorkImage32_DLL Lib "AMPLIB.DLL" Alias "ampCreateWorkImage" (ByRef pWorkImage As IntPtr, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer) As Integer
    ''' <summary>
    ''' Same out-parameter pattern as ampCreateWorkImage, but under a separate export, so the handle
    ''' comes from that export rather than from the bilevel create.
    ''' </summary>
    Private Declare Function ampCreateGrayWorkImage64_DLL Lib "AMPLIB64.DLL" Alias "ampCreateGrayWorkImage" (ByRef pWorkImage As IntPtr, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer) As Integer
    Private Declare Function ampCreateGrayWorkImage32_DLL Lib "AMPLIB.DLL" Alias "ampCreateGrayWorkImage" (ByRef pWorkImage As IntPtr, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer) As Integer
    ''' <summary>
    ''' Takes one more Integer than the other create calls. That value is passed through by value,
    ''' as given.
    ''' </summary>
    Private Declare Function ampCreateColorWorkImage64_DLL Lib "AMPLIB64.DLL" Alias "ampCreateColorWorkImage" (ByRef pWorkImage As IntPtr, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer, ByVal NewParam As Integer) As Integer
    Private Declare Function ampCreateColorWorkImage32_DLL Lib "AMPLIB.DLL" Alias "ampCreateColorWorkImage" (ByRef pWorkImage As IntPtr, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer, ByVal NewParam As Integer) As Integer
    ''' <summary>
    ''' The first handle goes in by value and must already exist. The ByRef second argument receives
    ''' a new handle, so the caller supplies a variable for it.
    ''' </summary>
    Private Declare Function ampCreateImageAlias64_DLL Lib "AMPLIB64.DLL" Alias "ampCreateImageAlias" (ByVal pWorkImage As IntPtr, ByRef PWorkImage2 As IntPtr) As Integer
    Private Declare Function ampCreateImageAlias32_DLL Lib "AMPLIB.DLL" Alias "ampCreateImageAlias" (ByVal pWorkImage As IntPtr, ByRef PWorkImage2 As IntPtr) As Integer
    ''' <summary>
    ''' Takes the handle by value, so the caller's IntPtr variable keeps its old value after the
    ''' call. Clearing it to IntPtr.Zero afterwards is up to the caller.
    ''' </summary>
    Private Declare Function ampFreeImage64_DLL Lib "AMPLIB64.DLL" Alias "ampFreeImage" (ByVal pWorkImage As IntPtr) As Integer
    Private Declare Function ampFreeImage32_DLL Lib "AMPLIB.DLL" Alias "ampFreeImage" (ByVal pWorkImage As IntPtr) As Integer
    ''' <summary>
    ''' Takes no arguments, so it acts on state held inside the library rather than on one handle
    ''' passed in.
    ''' </summary>
    Private Declare Function ampFreeAllImages64_DLL Lib "AMPLIB64.DLL" Alias "ampFreeAllImages" () As Integer
    Private Declare Function ampFreeAllImages32_DLL Lib "AMPLIB.DLL" Alias "ampFreeAllImages" () As Integer
    ''' <summary>
    ''' All six results are ByRef Integers, so the caller passes six variables and the call writes
    ''' into them. ampSetImageMetrics takes only dx, dy, ix and iy, so pitch and height can be read
    ''' here but not set through that call.
    ''' </summary>
    Private Declare Function ampGetImageMetrics64_DLL Lib "AMPLIB64.DLL" Alias "ampGetImageMetrics" (ByVal pWorkImage As IntPtr, ByRef dx As Integer, ByRef dy As Integer, ByRef ix As Integer, ByRef iy As Integer, ByRef pitch As Integer, ByRef height As Integer) As Integer
    Private Declare Function ampGetImageMetrics32_DLL Lib "AMPLIB.DLL" Alias "ampGetImageMetrics" (ByVal pWorkImage As IntPtr, ByRef dx As Integer, ByRef dy As Integer, ByRef ix As Integer, ByRef iy As Integer, ByRef pitch As Integer, ByRef height As Integer) As Integer
    ''' <summary>
    ''' Same six outputs as ampGetImageMetrics plus gdx and gdy, so a caller can switch to this form
    ''' without changing how it reads the first six.
    ''' </summary>
    Private Declare Function ampGetImageMetricsEx64_DLL Lib "AMPLIB64.DLL" Alias "ampGetImageMetricsEx" (ByVal pWorkImage As IntPtr, ByRef dx As Integer, ByRef dy As Integer, ByRef ix As Integer, ByRef iy As Integer, ByRef pitch As Integer, ByRef height As Integer, ByRef gdx As Integer, ByRef gdy As Integer) As Integer
    Private Declare Function ampGetImageMetricsEx32_DLL Lib "AMPLIB.DLL" Alias "ampGetImageMetricsEx" (ByVal pWorkImage As IntPtr, ByRef dx As Integer, ByRef dy As Integer, ByRef ix As Integer, ByRef iy As Integer, ByRef pitch As Integer, ByRef height As Integer, ByRef gdx As Integer, ByRef gdy As Integer) As Integer
    ''' <summary>
    ''' Same six outputs as ampGetImageMetrics plus bpp as the last ByRef. A caller that needs the
    ''' pixel depth of a gray image reads it here.
    ''' </summary>
    Private Declare Function ampGetGrayImageMetrics64_DLL Lib "AMPLIB64.DLL" Alias "ampGetGrayImageMetrics" (ByVal pWorkImage As IntPtr, ByRef dx As Integer, ByRef dy As Integer, ByRef ix As Integer, ByRef iy As Integer, ByRef pitch As Integer, ByRef height As Integer, ByRef bpp As Integer) As Integer
    Private Declare Function ampGetGrayImageMetrics32_DLL Lib "AMPLIB.DLL" Alias "ampGetGrayImageMetrics" (ByVal pWorkImage As IntPtr, ByRef dx As Integer, ByRef dy As Integer, ByRef ix As Integer, ByRef iy As Integer, ByRef pitch As Integer, ByRef height As Integer, ByRef bpp As Integer) As Integer
    ''' <summary>
    ''' All four values are passed ByVal, so nothing is written back. A caller that wants the
    ''' resulting pitch or height reads them again with ampGetImageMetrics.
    ''' </summary>
    Private Declare Function ampSetImageMetrics64_DLL Lib "AMPLIB64.DLL" Alias "ampSetImageMetrics" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal ix As Integer, ByVal iy As Integer) As Integer
    Private Declare Function ampSetImageMetrics32_DLL Lib "AMPLIB.DLL" Alias "ampSetImageMetrics" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal ix As Integer, ByVal iy As Integer) As Integer
    ''' <summary>
    ''' Xres and Yres are separate ByRef Integers, so horizontal and vertical resolution can differ
    ''' and both must be read.
    ''' </summary>
    Private Declare Function ampGetImageResolution64_DLL Lib "AMPLIB64.DLL" Alias "ampGetImageResolution" (ByVal pWorkImage As IntPtr, ByRef Xres As Integer, ByRef Yres As Integer) As Integer
    Private Declare Function ampGetImageResolution32_DLL Lib "AMPLIB.DLL" Alias "ampGetImageResolution" (ByVal pWorkImage As IntPtr, ByRef Xres As Integer, ByRef Yres As Integer) As Integer
    ''' <summary>
    ''' Takes Xres and Yres by value, mirroring ampGetImageResolution. Only whole numbers can be
    ''' passed.
    ''' </summary>
    Private Declare Function ampSetImageResolution64_DLL Lib "AMPLIB64.DLL" Alias "ampSetImageResolution" (ByVal pWorkImage As IntPtr, ByVal Xres As Integer, ByVal Yres As Integer) As Integer
    Private Declare Function ampSetImageResolution32_DLL Lib "AMPLIB.DLL" Alias "ampSetImageResolution" (ByVal pWorkImage As IntPtr, ByVal Xres As Integer, ByVal Yres As Integer) As Integer
    ''' <summary>
    ''' idata is a raw IntPtr, so the marshaler neither allocates nor copies anything. The caller
    ''' supplies memory large enough for the dx by dy block at X, Y, for example from GlobalAlloc
    ''' and GlobalLock or from Marshal.AllocHGlobal.
    ''' </summary>
    Private Declare Function ampGetImageBlock64_DLL Lib "AMPLIB64.DLL" Alias "ampGetImageBlock" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal idata As IntPtr) As Integer
    Private Declare Function ampGetImageBlock32_DLL Lib "AMPLIB.DLL" Alias "ampGetImageBlock" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal idata As IntPtr) As Integer
    ''' <summary>
    ''' A different export from ampGetGrayImageBlock further down, despite the similar name. This
    ''' one writes through a raw IntPtr, while that one takes a ByRef Short.
    ''' </summary>
    Private Declare Function ampGrayGetImageBlock64_DLL Lib "AMPLIB64.DLL" Alias "ampGrayGetImageBlock" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal idata As IntPtr) As Integer
    Private Declare Function ampGrayGetImageBlock32_DLL Lib "AMPLIB.DLL" Alias "ampGrayGetImageBlock" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal idata As IntPtr) As Integer
    ''' <summary>
    ''' A Byte() passed ByVal reaches the native side as a pointer to its first element, and the
    ''' array is pinned for the duration of the call. No length is passed, so the array itself must
    ''' cover the whole dx by dy block.
    ''' </summary>
    Private Declare Function ampPutImageBlock64_DLL Lib "AMPLIB64.DLL" Alias "ampPutImageBlock" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal idata As Byte()) As Integer
    Private Declare Function ampPutImageBlock32_DLL Lib "AMPLIB.DLL" Alias "ampPutImageBlock" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal idata As Byte()) As Integer
    ''' <summary>
    ''' The ByRef IntPtr receives an address inside the library's image memory. Managed code reads
    ''' that memory through Marshal.Copy or Marshal.Read* calls, because the pointer is not a
    ''' managed array.
    ''' </summary>
    Private Declare Function ampGetImageAddress64_DLL Lib "AMPLIB64.DLL" Alias "ampGetImageAddress" (ByVal pWorkImage As IntPtr, ByRef pdwAddr As IntPtr) As Integer
    Private Declare Function ampGetImageAddress32_DLL Lib "AMPLIB.DLL" Alias "ampGetImageAddress" (ByVal pWorkImage As IntPtr, ByRef pdwAddr As IntPtr) As Integer
    ''' <summary>
    ''' Same output as ampGetImageAddress, but for the pixel at X, Y, so the caller does not have to
    ''' add offsets itself.
    ''' </summary>
    Private Declare Function ampGetXYImageAddress64_DLL Lib "AMPLIB64.DLL" Alias "ampGetXYImageAddress" (ByVal pWorkImage As IntPtr, ByRef pdwAddr As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Integer
    Private Declare Function ampGetXYImageAddress32_DLL Lib "AMPLIB.DLL" Alias "ampGetXYImageAddress" (ByVal pWorkImage As IntPtr, ByRef pdwAddr As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Integer
    Private Declare Function ampClearImage64_DLL Lib "AMPLIB64.DLL" Alias "ampClearImage" (ByVal pWorkImage As IntPtr) As Integer
    Private Declare Function ampClearImage32_DLL Lib "AMPLIB.DLL" Alias "ampClearImage" (ByVal pWorkImage As IntPtr) As Integer
    ''' <summary>
    ''' Takes one Integer fill value. ampFillImage below has the same signature, so swapping the two
    ''' calls compiles without error but calls a different export.
    ''' </summary>
    Private Declare Function ampOutsideFillImage64_DLL Lib "AMPLIB64.DLL" Alias "ampOutsideFillImage" (ByVal pWorkImage As IntPtr, ByVal value As Integer) As Integer
    Private Declare Function ampOutsideFillImage32_DLL Lib "AMPLIB.DLL" Alias "ampOutsideFillImage" (ByVal pWorkImage As IntPtr, ByVal value As Integer) As Integer
    Private Declare Function ampFillImage64_DLL Lib "AMPLIB64.DLL" Alias "ampFillImage" (ByVal pWorkImage As IntPtr, ByVal value As Integer) As Integer
    Private Declare Function ampFillImage32_DLL Lib "AMPLIB.DLL" Alias "ampFillImage" (ByVal pWorkImage As IntPtr, ByVal value As Integer) As Integer
    Private Declare Function ampInvertImage64_DLL Lib "AMPLIB64.DLL" Alias "ampInvertImage" (ByVal pWorkImage As IntPtr) As Integer
    Private Declare Function ampInvertImage32_DLL Lib "AMPLIB.DLL" Alias "ampInvertImage" (ByVal pWorkImage As IntPtr) As Integer
    ''' <summary>
    ''' axis is an Integer here, while ampGrayMirrorImage takes a Byte. With Option Strict Off,
    ''' passing an Integer above 255 to the gray form compiles but throws an OverflowException at
    ''' run time.
    ''' </summary>
    Private Declare Function ampMirrorImage64_DLL Lib "AMPLIB64.DLL" Alias "ampMirrorImage" (ByVal pWorkImage As IntPtr, ByVal axis As Integer) As Integer
    Private Declare Function ampMirrorImage32_DLL Lib "AMPLIB.DLL" Alias "ampMirrorImage" (ByVal pWorkImage As IntPtr, ByVal axis As Integer) As Integer
    ''' <summary>
    ''' The source handle comes first and the destination second. Swapping them compiles but writes
    ''' into the wrong image. The same source-then-destination order holds for the convert, blit,
    ''' rotate, scale and filter calls below.
    ''' </summary>
    Private Declare Function ampCopyImage64_DLL Lib "AMPLIB64.DLL" Alias "ampCopyImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr) As Integer
    Private Declare Function ampCopyImage32_DLL Lib "AMPLIB.DLL" Alias "ampCopyImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr) As Integer
    ''' <summary>
    ''' Style and Mode are separate Integers passed unchanged, together with the source and
    ''' destination handles.
    ''' </summary>
    Private Declare Function ampConvertImage64_DLL Lib "AMPLIB64.DLL" Alias "ampConvertImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal Style As Integer, ByVal Mode As Integer) As Integer
    Private Declare Function ampConvertImage32_DLL Lib "AMPLIB.DLL" Alias "ampConvertImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal Style As Integer, ByVal Mode As Integer) As Integer
    Private Declare Function ampBitBltImage64_DLL Lib "AMPLIB64.DLL" Alias "ampBitBltImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal OpCode As Integer) As Integer
    Private Declare Function ampBitBltImage32_DLL Lib "AMPLIB.DLL" Alias "ampBitBltImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal OpCode As Integer) As Integer
    ''' <summary>
    ''' Angle is an Integer, so only whole-number angles can be expressed through this binding.
    ''' </summary>
    Private Declare Function ampRotateImage64_DLL Lib "AMPLIB64.DLL" Alias "ampRotateImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal Angle As Integer) As Integer
    Private Declare Function ampRotateImage32_DLL Lib "AMPLIB.DLL" Alias "ampRotateImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal Angle As Integer) As Integer
    ''' <summary>
    ''' The scale arrives as two Integer pairs (x_in with x_out, and y_in with y_out) plus a
    ''' threshold. Each axis is given as two whole numbers rather than as one fractional factor.
    ''' </summary>
    Private Declare Function ampScaleImage64_DLL Lib "AMPLIB64.DLL" Alias "ampScaleImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal threshold As Integer, ByVal x_in As Integer, ByVal x_out As Integer, ByVal y_in As Integer, ByVal y_out As Integer) As Integer
    Private Declare Function ampScaleImage32_DLL Lib "AMPLIB.DLL" Alias "ampScaleImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal threshold As Integer, ByVal x_in As Integer, ByVal x_out As Integer, ByVal y_in As Integer, ByVal y_out As Integer) As Integer
    ''' <summary>
    ''' Unlike ampScaleImage, the width is given as a Double, so fractional widths pass through
    ''' unchanged. Resolution is given as two Integers.
    ''' </summary>
    Private Declare Function ampScaleWidthResolution64_DLL Lib "AMPLIB64.DLL" Alias "ampScaleWidthResolution" (ByVal pSourceWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal nXResolution As Integer, ByVal nYResolution As Integer, ByVal dblWidth As Double) As Integer
    Private Declare Function ampScaleWidthResolution32_DLL Lib "AMPLIB.DLL" Alias "ampScaleWidthResolution" (ByVal pSourceWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal nXResolution As Integer, ByVal nYResolution As Integer, ByVal dblWidth As Double) As Integer
    ''' <summary>
    ''' Both name strings are marshaled as null-terminated ANSI copies, because a Declare without a
    ''' character-set modifier uses ANSI. Characters that the system code page cannot represent are
    ''' replaced during conversion.
    ''' </summary>
    Private Declare Function ampFilterImage64_DLL Lib "AMPLIB64.DLL" Alias "ampFilterImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal szFilterName As String, ByVal szSubcode As String, ByVal threshold As Integer) As Integer
    Private Declare Function ampFilterImage32_DLL Lib "AMPLIB.DLL" Alias "ampFilterImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal szFilterName As String, ByVal szSubcode As String, ByVal threshold As Integer) As Integer
    ''' <summary>
    ''' grayprocess takes one GRAY constant per call. Because those constants are indexes, several
    ''' steps need several calls, in the order they are wanted.
    ''' </summary>
    Private Declare Function ampGrayProcesses64_DLL Lib "AMPLIB64.DLL" Alias "ampGrayProcesses" (ByVal pWorkImage As IntPtr, ByVal grayprocess As Integer) As Integer
    Private Declare Function ampGrayProcesses32_DLL Lib "AMPLIB.DLL" Alias "ampGrayProcesses" (ByVal pWorkImage As IntPtr, ByVal grayprocess As Integer) As Integer
    ''' <summary>
    ''' A separate export with the spelling "Grey" and an nStyle argument. It is not another name
    ''' for ampGrayProcesses, so GRAY indexes and nStyle values are not interchangeable.
    ''' </summary>
    Private Declare Function ampGreyImageProcess64_DLL Lib "AMPLIB64.DLL" Alias "ampGreyImageProcess" (ByVal pWorkImage As IntPtr, ByVal nStyle As Integer) As Integer
    Private Declare Function ampGreyImageProcess32_DLL Lib "AMPLIB.DLL" Alias "ampGreyImageProcess" (ByVal pWorkImage As IntPtr, ByVal nStyle As Integer) As Integer
    Private Declare Function ampGrayAdaptiveThreshold64_DLL Lib "AMPLIB64.DLL" Alias "ampGrayAdaptiveThreshold" (ByVal pWorkImage As IntPtr, ByVal nEnhanceDetail As Integer) As Integer
    Private Declare Function ampGrayAdaptiveThreshold32_DLL Lib "AMPLIB.DLL" Alias "ampGrayAdaptiveThreshold" (ByVal pWorkImage As IntPtr, ByVal nEnhanceDetail As Integer) As Integer
    ''' <summary>
    ''' Source handle, destination handle, then the target Xres and Yres by value.
    ''' </summary>
    Private Declare Function ampGrayScaleResolution64_DLL Lib "AMPLIB64.DLL" Alias "ampGrayScaleResolution" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal Xres As Integer, ByVal Yres As Integer) As Integer
    Private Declare Function ampGrayScaleResolution32_DLL Lib "AMPLIB.DLL" Alias "ampGrayScaleResolution" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal Xres As Integer, ByVal Yres As Integer) As Integer
    ''' <summary>
    ''' idata is ByRef Short, so the native side receives the address of the one Short variable
    ''' passed in. To reach a larger buffer, a caller passes the first element of a Short array
    ''' ByRef.
    ''' </summary>
    Private Declare Function ampGetGrayImageBlock64_DLL Lib "AMPLIB64.DLL" Alias "ampGetGrayImageBlock" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal X As Integer, ByVal Y As Integer, ByRef idata As Short) As Integer
    Private Declare Function ampGetGrayImageBlock32_DLL Lib "AMPLIB.DLL" Alias "ampGetGrayImageBlock" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal X As Integer, ByVal Y As Integer, ByRef idata As Short) As Integer
    ''' <summary>
    ''' Mirrors ampGetGrayImageBlock: data goes out through the address of a ByRef Short, with dx,
    ''' dy, X and Y giving the block.
    ''' </summary>
    Private Declare Function ampGrayPutImageBlock64_DLL Lib "AMPLIB64.DLL" Alias "ampGrayPutImageBlock" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal X As Integer, ByVal Y As Integer, ByRef idata As Short) As Integer
    Private Declare Function ampGrayPutImageBlock32_DLL Lib "AMPLIB.DLL" Alias "ampGrayPutImageBlock" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal X As Integer, ByVal Y As Integer, ByRef idata As Short) As Integer
    ''' <summary>
    ''' axis is a Byte, so only values from 0 to 255 are accepted. ampMirrorImage takes the same
    ''' idea as an Integer.
    ''' </summary>
    Private Declare Function ampGrayMirrorImage64_DLL Lib "AMPLIB64.DLL" Alias "ampGrayMirrorImage" (ByVal pWorkImage As IntPtr, ByVal axis As Byte) As Integer
    Private Declare Function ampGrayMirrorImage32_DLL Lib "AMPLIB.DLL" Alias "ampGrayMirrorImage" (ByVal pWorkImage As IntPtr, ByVal axis As Byte) As Integer
    ''' <summary>
    ''' Same source, destination, Style and Mode as ampConvertImage, plus a Threshold Integer at the
    ''' end.
    ''' </summary>
    Private Declare Function ampPixelDepthUpdate64_DLL Lib "AMPLIB64.DLL" Alias "ampPixelDepthUpdate" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal Style As Integer, ByVal Mode As Integer, ByVal Threshold As Integer) As Integer
    Private Declare Function ampPixelDepthUpdate32_DLL Lib "AMPLIB.DLL" Alias "ampPixelDepthUpdate" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal Style As Integer, ByVal Mode As Integer, ByVal Threshold As Integer) As Integer
    ''' <summary>
    ''' dblPCS is the one Double among the arguments, so it is passed as an 8-byte floating value.
    ''' The three Integers after it are passed unchanged.
    ''' </summary>
    Private Declare Function ampDynamicThreshold64_DLL Lib "AMPLIB64.DLL" Alias "ampDynamicThreshold" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal dblPCS As Double, ByVal nAbsBlackThresh As Integer, ByVal nHisto As Integer, ByVal nLowPass As Integer) As Integer
    Private Declare Function ampDynamicThreshold32_DLL Lib "AMPLIB.DLL" Alias "ampDynamicThreshold" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal dblPCS As Double, ByVal nAbsBlackThresh As Integer, ByVal nHisto As Integer, ByVal nLowPass As Integer) As Integer
    Private Declare Function ampGrayInterpolate64_DLL Lib "AMPLIB64.DLL" Alias "ampGrayInterpolate" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr) As Integer
    Private Declare Function ampGrayInterpolate32_DLL Lib "AMPLIB.DLL" Alias "ampGrayInterpolate" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr) As Integer
    ''' <summary>
    ''' pnRemoved is ByRef, so the caller passes a variable and reads the count from it after the
    ''' call.
    ''' </summary>
    Private Declare Function ampDeBackEx64_DLL Lib "AMPLIB64.DLL" Alias "ampDeBackEx" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal threshold As Integer, ByVal subcode As Integer, ByRef pnRemoved As Integer) As Integer
    Private Declare Function ampDeBackEx32_DLL Lib "AMPLIB.DLL" Alias "ampDeBackEx" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal threshold As Integer, ByVal subcode As Integer, ByRef pnRemoved As Integer) As Integer
    Private Declare Function ampGrayImageFrameEx64_DLL Lib "AMPLIB64.DLL" Alias "ampGrayImageFrameEx" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal minDx As Integer, ByVal minDy As Integer) As Integer
    Private Declare Function ampGrayImageFrameEx32_DLL Lib "AMPLIB.DLL" Alias "ampGrayImageFrameEx" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal minDx As Integer, ByVal minDy As Integer) As Integer
    ''' <summary>
    ''' FileName and both option strings are converted to ANSI in the system code page. A path with
    ''' characters that code page lacks reaches the native side altered. imgnum selects which image
    ''' in the file to load.
    ''' </summary>
    Private Declare Function ampLoadImage64_DLL Lib "AMPLIB64.DLL" Alias "ampLoadImage" (ByVal pWorkImage As IntPtr, ByVal FileName As String, ByVal szOpts As String, ByVal szCtype As String, ByVal imgnum As Integer) As Integer
    Private Declare Function ampLoadImage32_DLL Lib "AMPLIB.DLL" Alias "ampLoadImage" (ByVal pWorkImage As IntPtr, ByVal FileName As String, ByVal szOpts As String, ByVal szCtype As String, ByVal imgnum As Integer) As Integer
    ''' <summary>
    ''' Same as ampLoadImage, but it reads from fid, an Integer file identifier, instead of opening
    ''' a file by name.
    ''' </summary>
    Private Declare Function ampLoadImageHnd64_DLL Lib "AMPLIB64.DLL" Alias "ampLoadImageHnd" (ByVal pWorkImage As IntPtr, ByVal fid As Integer, ByVal szOpts As String, ByVal szCtype As String, ByVal imgnum As Integer) As Integer
    Private Declare Function ampLoadImageHnd32_DLL Lib "AMPLIB.DLL" Alias "ampLoadImageHnd" (ByVal pWorkImage As IntPtr, ByVal fid As Integer, ByVal szOpts As String, ByVal szCtype As String, ByVal imgnum As Integer) As Integer
    ''' <summary>
    ''' The encoded image comes from caller memory at pbyBuffer with length BufferSize. Because it
    ''' is a raw IntPtr, that memory must stay allocated until the call returns.
    ''' </summary>
    Private Declare Function ampLoadImageBuffer64_DLL Lib "AMPLIB64.DLL" Alias "ampLoadImageBuffer" (ByVal pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal imgnum As Integer, ByVal pbyBuffer As IntPtr, ByVal BufferSize As Integer) As Integer
    Private Declare Function ampLoadImageBuffer32_DLL Lib "AMPLIB.DLL" Alias "ampLoadImageBuffer" (ByVal pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal imgnum As Integer, ByVal pbyBuffer As IntPtr, ByVal BufferSize As Integer) As Integer
    ''' <summary>
    ''' Unlike ampLoadImageBuffer, the encoded data and the license block are both managed Byte
    ''' arrays, pinned only for the duration of the call, and nBufferSize is given separately from
    ''' the array length.
    ''' </summary>
    Private Declare Function ampLoadImageBufferExXip64_DLL Lib "AMPLIB64.DLL" Alias "ampLoadImageBufferExXip" (ByVal pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal imgnum As Integer, ByVal buffer As Byte(), ByVal nBufferSize As Integer, ByVal license As Byte()) As Integer
    Private Declare Function ampLoadImageBufferExXip32_DLL Lib "AMPLIB.DLL" Alias "ampLoadImageBufferExXip" (ByVal pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal imgnum As Integer, ByVal buffer As Byte(), ByVal nBufferSize As Integer, ByVal license As Byte()) As Integer
    ''' <summary>
    ''' The LPStr attributes state explicitly the ANSI marshaling that a Declare without a
    ''' character-set modifier already uses, so this form and the 32-bit form pass the strings the
    ''' same way.
    ''' </summary>
    Private Declare Function ampSaveImage64_DLL Lib "AMPLIB64.DLL" Alias "ampSaveImage" (ByVal pWorkImage As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal szFileName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal szOpts As String, <MarshalAs(UnmanagedType.LPStr)> ByVal szCtype As String, ByVal KDY As Integer) As Integer
    Private Declare Function ampSaveImage32_DLL Lib "AMPLIB.DLL" Alias "ampSaveImage" (ByVal pWorkImage As IntPtr, ByVal szFileName As String, ByVal szOpts As String, ByVal szCtype As String, ByVal KDY As Integer) As Integer
    ''' <summary>
    ''' Same arguments as ampSaveImage plus nNoAscii, an Integer passed by value at the end.
    ''' </summary>
    Private Declare Function ampSaveImageEx64_DLL Lib "AMPLIB64.DLL" Alias "ampSaveImageEx" (ByVal pWorkImage As IntPtr, ByVal szFileName As String, ByVal szOpts As String, ByVal szCtype As String, ByVal KDY As Integer, ByVal nNoAscii As Integer) As Integer
    Private Declare Function ampSaveImageEx32_DLL Lib "AMPLIB.DLL" Alias "ampSaveImageEx" (ByVal pWorkImage As IntPtr, ByVal szFileName As String, ByVal szOpts As String, ByVal szCtype As String, ByVal KDY As Integer, ByVal nNoAscii As Integer) As Integer
    ''' <summary>
    ''' The caller supplies pbyBuffer with capacity nBufferSize. nBufferUsed comes back ByRef, so
    ''' only the first nBufferUsed bytes of that memory belong to the saved image.
    ''' </summary>
    Private Declare Function ampSaveImageBuffer64_DLL Lib "AMPLIB64.DLL" Alias "ampSaveImageBuffer" (ByVal pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal KDY As Integer, ByVal pbyBuffer As IntPtr, ByVal nBufferSize As Integer, ByRef nBufferUsed As Integer) As Integer
    Private Declare Function ampSaveImageBuffer32_DLL Lib "AMPLIB.DLL" Alias "ampSaveImageBuffer" (ByVal pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal KDY As Integer, ByVal pbyBuffer As IntPtr, ByVal nBufferSize As Integer, ByRef nBufferUsed As Integer) As Integer
    ''' <summary>
    ''' Writes through fid, an Integer file identifier, instead of a file name. The other arguments
    ''' are those of ampSaveImage.
    ''' </summary>
    Private Declare Function ampSaveImageHnd64_DLL Lib "AMPLIB64.DLL" Alias "ampSaveImageHnd" (ByVal pWorkImage As IntPtr, ByVal fid As Integer, ByVal szOpts As String, ByVal szCtype As String, ByVal KDY As Integer) As Integer
    Private Declare Function ampSaveImageHnd32_DLL Lib "AMPLIB.DLL" Alias "ampSaveImageHnd" (ByVal pWorkImage As IntPtr, ByVal fid As Integer, ByVal szOpts As String, ByVal szCtype As String, ByVal KDY As Integer) As Integer
    ''' <summary>
    ''' state is an Integer and mStr an ANSI string, both passed by value.
    ''' </summary>
    Private Declare Function ampTraceEnable64_DLL Lib "AMPLIB64.DLL" Alias "ampTraceEnable" (ByVal state As Integer, ByVal mStr As String) As Integer
    Private Declare Function ampTraceEnable32_DLL Lib "AMPLIB.DLL" Alias "ampTraceEnable" (ByVal state As Integer, ByVal mStr As String) As Integer
    ''' <summary>
    ''' FilePos is an Integer, so the largest offset that can be passed is 2147483647.
    ''' </summary>
    Private Declare Function ampSetInputImageMetrics64_DLL Lib "AMPLIB64.DLL" Alias "ampSetInputImageMetrics" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal FilePos As Integer) As Integer
    Private Declare Function ampSetInputImageMetrics32_DLL Lib "AMPLIB.DLL" Alias "ampSetInputImageMetrics" (ByVal pWorkImage As IntPtr, ByVal dx As Integer, ByVal dy As Integer, ByVal FilePos As Integer) As Integer
    ''' <summary>
    ''' Works file to file without a work image. The compression type of the extracted image comes
    ''' back through the ByRef pCompressionType.
    ''' </summary>
    Private Declare Function ampExtractTIFFImage64_DLL Lib "AMPLIB64.DLL" Alias "ampExtractTIFFImage" (ByVal SourceFileName As String, ByVal DestFileName As String, ByVal imgnum As Integer, ByRef pCompressionType As Integer) As Integer
    Private Declare Function ampExtractTIFFImage32_DLL Lib "AMPLIB.DLL" Alias "ampExtractTIFFImage" (ByVal SourceFileName As String, ByVal DestFileName As String, ByVal imgnum As Integer, ByRef pCompressionType As Integer) As Integer
    ''' <summary>
    ''' The count comes back through ByRef nImageCount. A load loop can use it to bound the imgnum
    ''' values it passes to ampLoadImage.
    ''' </summary>
    Private Declare Function ampCountImages64_DLL Lib "AMPLIB64.DLL" Alias "ampCountImages" (ByVal FileName As String, ByVal szOpts As String, ByVal szCtype As String, ByRef nImageCount As Integer) As Integer
    Private Declare Function ampCountImages32_DLL Lib "AMPLIB.DLL" Alias "ampCountImages" (ByVal FileName As String, ByVal szOpts As String, ByVal szCtype As String, ByRef nImageCount As Integer) As Integer
    ''' <summary>
    ''' pPrepInfoBuf is a managed Byte() pinned for the call, so the native side reads and writes
    ''' the caller's array directly. Its length has to match what that side expects, because no size
    ''' is passed.
    ''' </summary>
    Private Declare Function ampPrepMicr64_DLL Lib "AMPLIB64.DLL" Alias "ampPrepMicr" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal pPrepInfoBuf As Byte()) As Integer
    Private Declare Function ampPrepMicr32_DLL Lib "AMPLIB.DLL" Alias "ampPrepMicr" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal pPrepInfoBuf As Byte()) As Integer
    ''' <summary>
    ''' Besides the source and destination handles and two input Byte arrays, every ByRef Integer
    ''' from pnFoundGlyphs onward is an output. After the call, the caller reads nine values from
    ''' the variables it passed.
    ''' </summary>
    Private Declare Function ampSobelEdgePrepEx64_DLL Lib "AMPLIB64.DLL" Alias "ampSobelEdgePrepEx" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal pPrepInfoBuf As Byte(), ByVal nImageType As Integer, ByVal pVirtualCoord As Byte(), ByVal nMinDx As Integer, ByVal nMinDy As Integer, ByVal nMinGlyphs As Integer, ByVal nTypeGlyphs As Integer, ByRef pnFoundGlyphs As Integer, ByRef pnGlyphX As Integer, ByRef pnGlyphY As Integer, ByRef pnGlyphDX As Integer, ByRef pnGlyphDY As Integer, ByRef pnStrengthLeftOut As Integer, ByRef pnStrengthRightOut As Integer, ByRef pnStrengthTopOut As Integer, ByRef pnStrengthBottomOut As Integer) As Integer
    Private Declare Function ampSobelEdgePrepEx32_DLL Lib "AMPLIB.DLL" Alias "ampSobelEdgePrepEx" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal pPrepInfoBuf As Byte(), ByVal nImageType As Integer, ByVal pVirtualCoord As Byte(), ByVal nMinDx As Integer, ByVal nMinDy As Integer, ByVal nMinGlyphs As Integer, ByVal nTypeGlyphs As Integer, ByRef pnFoundGlyphs As Integer, ByRef pnGlyphX As Integer, ByRef pnGlyphY As Integer, ByRef pnGlyphDX As Integer, ByRef pnGlyphDY As Integer, ByRef pnStrengthLeftOut As Integer, ByRef pnStrengthRightOut As Integer, ByRef pnStrengthTopOut As Integer, ByRef pnStrengthBottomOut As Integer) As Integer
    ''' <summary>
    ''' Takes only the image and a Byte() info buffer. ampReadMicrCamera and ampReadMicrScanner have
    ''' the same shape, so the choice of export, not the arguments, separates the three.
    ''' </summary>
    Private Declare Function ampReadMicr64_DLL Lib "AMPLIB64.DLL" Alias "ampReadMicr" (ByVal pWorkImage As IntPtr, ByVal pMicrInfoBuf As Byte()) As Integer
    Private Declare Function ampReadMicr32_DLL Lib "AMPLIB.DLL" Alias "ampReadMicr" (ByVal pWorkImage As IntPtr, ByVal pMicrInfoBuf As Byte()) As Integer
    Private Declare Function ampReadMicrCamera64_DLL Lib "AMPLIB64.DLL" Alias "ampReadMicrCamera" (ByVal pWorkImage As IntPtr, ByVal pMicrInfoBuf As Byte()) As Integer
    Private Declare Function ampReadMicrCamera32_DLL Lib "AMPLIB.DLL" Alias "ampReadMicrCamera" (ByVal pWorkImage As IntPtr, ByVal pMicrInfoBuf As Byte()) As Integer
    ''' <summary>
    ''' Adds four ByRef Integers after the info buffer, so the region the call reports comes back in
    ''' the caller's variables.
    ''' </summary>
    Private Declare Function ampReadMicrPage64_DLL Lib "AMPLIB64.DLL" Alias "ampReadMicrPage" (ByVal pWorkImage As IntPtr, ByVal pMicrInfoBuf As Byte(), ByRef nRoiX As Integer, ByRef nRoiY As Integer, ByRef nRoiDX As Integer, ByRef nRoiDY As Integer) As Integer
    Private Declare Function ampReadMicrPage32_DLL Lib "AMPLIB.DLL" Alias "ampReadMicrPage" (ByVal pWorkImage As IntPtr, ByVal pMicrInfoBuf As Byte(), ByRef nRoiX As Integer, ByRef nRoiY As Integer, ByRef nRoiDX As Integer, ByRef nRoiDY As Integer) As Integer
    ''' <summary>
    ''' Front and rear images go in as handles. szMicrOutput is a raw IntPtr, so the caller provides
    ''' writable memory for the text and converts it afterwards. The two Byte() buffers receive
    ''' structured results.
    ''' </summary>
    Private Declare Function ampReadCamera64_DLL Lib "AMPLIB64.DLL" Alias "ampReadCamera" (ByVal pWFront As IntPtr, ByVal pWRear As IntPtr, ByVal szInputOptions As String, ByVal szMicrOutput As IntPtr, ByVal pWFrontTIFF As IntPtr, ByVal pWRearTIFF As IntPtr, ByVal pCameraResultBuf As Byte(), ByVal pResultInfoBuf As Byte()) As Integer
    Private Declare Function ampReadCamera32_DLL Lib "AMPLIB.DLL" Alias "ampReadCamera" (ByVal pWFront As IntPtr, ByVal pWRear As IntPtr, ByVal szInputOptions As String, ByVal szMicrOutput As IntPtr, ByVal pWFrontTIFF As IntPtr, ByVal pWRearTIFF As IntPtr, ByVal pCameraResultBuf As Byte(), ByVal pResultInfoBuf As Byte()) As Integer
    ''' <summary>
    ''' Same arguments as ampReadCamera plus two more handles for gray front and rear images at the
    ''' end.
    ''' </summary>
    Private Declare Function ampReadCameraEx64_DLL Lib "AMPLIB64.DLL" Alias "ampReadCameraEx" (ByVal pWFront As IntPtr, ByVal pWRear As IntPtr, ByVal szInputOptions As String, ByVal szMicrOutput As IntPtr, ByVal pWFrontTIFF As IntPtr, ByVal pWRearTIFF As IntPtr, ByVal pCameraResult2Buf As Byte(), ByVal pResultInfoBuf As Byte(), ByVal pWFrontGray As IntPtr, ByVal pWRearGray As IntPtr) As Integer
    Private Declare Function ampReadCameraEx32_DLL Lib "AMPLIB.DLL" Alias "ampReadCameraEx" (ByVal pWFront As IntPtr, ByVal pWRear As IntPtr, ByVal szInputOptions As String, ByVal szMicrOutput As IntPtr, ByVal pWFrontTIFF As IntPtr, ByVal pWRearTIFF As IntPtr, ByVal pCameraResult2Buf As Byte(), ByVal pResultInfoBuf As Byte(), ByVal pWFrontGray As IntPtr, ByVal pWRearGray As IntPtr) As Integer
    Private Declare Function ampReadMicrScanner64_DLL Lib "AMPLIB64.DLL" Alias "ampReadMicrScanner" (ByVal pWorkImage As IntPtr, ByVal pMicrInfoBuf As Byte()) As Integer
    Private Declare Function ampReadMicrScanner32_DLL Lib "AMPLIB.DLL" Alias "ampReadMicrScanner" (ByVal pWorkImage As IntPtr, ByVal pMicrInfoBuf As Byte()) As Integer
    ''' <summary>
    ''' Has the same argument layout as ampReadCamera. Only the export name separates the scanner
    ''' path from the camera path.
    ''' </summary>
    Private Declare Function ampReadScannerForChecks64_DLL Lib "AMPLIB64.DLL" Alias "ampReadScannerForChecks" (ByVal pWFront As IntPtr, ByVal pWRear As IntPtr, ByVal szInputOptions As String, ByVal szMicrOutput As IntPtr, ByVal pWFrontTIFF As IntPtr, ByVal pWRearTIFF As IntPtr, ByVal pScannerResultBuf As Byte(), ByVal pResultInfoBuf As Byte()) As Integer
    Private Declare Function ampReadScannerForChecks32_DLL Lib "AMPLIB.DLL" Alias "ampReadScannerForChecks" (ByVal pWFront As IntPtr, ByVal pWRear As IntPtr, ByVal szInputOptions As String, ByVal szMicrOutput As IntPtr, ByVal pWFrontTIFF As IntPtr, ByVal pWRearTIFF As IntPtr, ByVal pScannerResultBuf As Byte(), ByVal pResultInfoBuf As Byte()) As Integer
    ''' <summary>
    ''' Takes no arguments, so it acts on state the library holds rather than on an image passed in.
    ''' </summary>
    Private Declare Function ampReadMicrClose64_DLL Lib "AMPLIB64.DLL" Alias "ampReadMicrClose" () As Integer
    Private Declare Function ampReadMicrClose32_DLL Lib "AMPLIB.DLL" Alias "ampReadMicrClose" () As Integer
    ''' <summary>
    ''' pMicrInfo is a structure passed ByRef, so the native side works on the caller's copy, and
    ''' any change it makes is visible after the call. Its layout has to match the native definition
    ''' field for field.
    ''' </summary>
    Private Declare Function ampReadMicrRepair64_DLL Lib "AMPLIB64.DLL" Alias "ampReadMicrRepair" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByRef pMicrInfo As ampMICRINFO) As Integer
    Private Declare Function ampReadMicrRepair32_DLL Lib "AMPLIB.DLL" Alias "ampReadMicrRepair" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByRef pMicrInfo As ampMICRINFO) As Integer
    ''' <summary>
    ''' Takes three ampMICRINFO structures by reference. p3 and p4 are passed as named and are not
    ''' given further meaning here.
    ''' </summary>
    Private Declare Function ampVoteMicrRepair64_DLL Lib "AMPLIB64.DLL" Alias "ampVoteMicrRepair" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByRef pMicrInfo As ampMICRINFO, ByRef p3 As ampMICRINFO, ByRef p4 As ampMICRINFO) As Integer
    Private Declare Function ampVoteMicrRepair32_DLL Lib "AMPLIB.DLL" Alias "ampVoteMicrRepair" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByRef pMicrInfo As ampMICRINFO, ByRef p3 As ampMICRINFO, ByRef p4 As ampMICRINFO) As Integer
    ''' <summary>
    ''' Has the same signature as ampVoteMicrRepair, and ampVoteIrdRepair and ampVoteIrdRetry below
    ''' share it too. Swapping any of the four compiles without error but calls a different export.
    ''' </summary>
    Private Declare Function ampVoteMicrRetry64_DLL Lib "AMPLIB64.DLL" Alias "ampVoteMicrRetry" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO) As Integer
    Private Declare Function ampVoteMicrRetry32_DLL Lib "AMPLIB.DLL" Alias "ampVoteMicrRetry" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO) As Integer
    Private Declare Function ampVoteIrdRepair64_DLL Lib "AMPLIB64.DLL" Alias "ampVoteIrdRepair" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO) As Integer
    Private Declare Function ampVoteIrdRepair32_DLL Lib "AMPLIB.DLL" Alias "ampVoteIrdRepair" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO) As Integer
    Private Declare Function ampVoteIrdRetry64_DLL Lib "AMPLIB64.DLL" Alias "ampVoteIrdRetry" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO) As Integer
    Private Declare Function ampVoteIrdRetry32_DLL Lib "AMPLIB.DLL" Alias "ampVoteIrdRetry" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO) As Integer
    ''' <summary>
    ''' The minimum confidences go in as a ByRef structure, but the per-field output is a Byte()
    ''' here. engineLevel and minTotalConfidence are ByRef, so the call can write back to them.
    ''' </summary>
    Private Declare Function ampFieldVerify64_DLL Lib "AMPLIB64.DLL" Alias "ampFieldVerify" (ByVal pWorkImage As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO, ByRef pConfidenceMinInput As ampFIELDCONFIDENCE, ByVal pConfidenceMinOutput As Byte(), ByRef engineLevel As Integer, ByRef minTotalConfidence As Integer) As Integer
    Private Declare Function ampFieldVerify32_DLL Lib "AMPLIB.DLL" Alias "ampFieldVerify" (ByVal pWorkImage As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO, ByRef pConfidenceMinInput As ampFIELDCONFIDENCE, ByVal pConfidenceMinOutput As Byte(), ByRef engineLevel As Integer, ByRef minTotalConfidence As Integer) As Integer
    ''' <summary>
    ''' Has the same signature as ampFieldVerify under a separate export, so the two are told apart
    ''' only by name.
    ''' </summary>
    Private Declare Function ampFieldVerifyIrd64_DLL Lib "AMPLIB64.DLL" Alias "ampFieldVerifyIrd" (ByVal pWorkImage As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO, ByRef pConfidenceMinInput As ampFIELDCONFIDENCE, ByVal pConfidenceMinOutput As Byte(), ByRef engineLevel As Integer, ByRef minTotalConfidence As Integer) As Integer
    Private Declare Function ampFieldVerifyIrd32_DLL Lib "AMPLIB.DLL" Alias "ampFieldVerifyIrd" (ByVal pWorkImage As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO, ByRef pConfidenceMinInput As ampFIELDCONFIDENCE, ByVal pConfidenceMinOutput As Byte(), ByRef engineLevel As Integer, ByRef minTotalConfidence As Integer) As Integer
    ''' <summary>
    ''' Unlike ampFieldVerify, the result and field-present data are ampFIELDCONFIDENCE structures
    ''' passed ByRef, and nEngineMax is passed by value. In the 32-bit form below, the first
    ''' argument is declared as Integer, so it is given an Integer value rather than an IntPtr.
    ''' </summary>
    Private Declare Function ampFieldVerifyEx64_DLL Lib "AMPLIB64.DLL" Alias "ampFieldVerifyEx" (ByVal IntPtr As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO, ByRef pConfidenceMinInput As ampFIELDCONFIDENCE, ByRef pConfidenceResult As ampFIELDCONFIDENCE, ByRef pInputFieldPresent As ampFIELDCONFIDENCE, ByRef engineLevel As Integer, ByRef allVerify As Integer, ByVal nEngineMax As Integer) As Integer
    Private Declare Function ampFieldVerifyEx32_DLL Lib "AMPLIB.DLL" Alias "ampFieldVerifyEx" (ByVal IntPtr As Integer, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO, ByRef pConfidenceMinInput As ampFIELDCONFIDENCE, ByRef pConfidenceResult As ampFIELDCONFIDENCE, ByRef pInputFieldPresent As ampFIELDCONFIDENCE, ByRef engineLevel As Integer, ByRef allVerify As Integer, ByVal nEngineMax As Integer) As Integer
    ''' <summary>
    ''' Both structures are passed by reference, so the native side can read from and write to
    ''' either one.
    ''' </summary>
    Private Declare Function ampParseMicr64_DLL Lib "AMPLIB64.DLL" Alias "ampParseMicr" (ByRef pMicrInfo As ampMICRINFO, ByRef prMicrInfo As ampMICRINFO) As Integer
    Private Declare Function ampParseMicr32_DLL Lib "AMPLIB.DLL" Alias "ampParseMicr" (ByRef pMicrInfo As ampMICRINFO, ByRef prMicrInfo As ampMICRINFO) As Integer
    Private Declare Function ampReadOCR64_DLL Lib "AMPLIB64.DLL" Alias "ampReadOCR" (ByVal pWorkImage As IntPtr, ByVal pOCRInfo As Byte()) As Integer
    Private Declare Function ampReadOCR32_DLL Lib "AMPLIB.DLL" Alias "ampReadOCR" (ByVal pWorkImage As IntPtr, ByVal pOCRInfo As Byte()) As Integer
    ''' <summary>
    ''' Five field strings and a translation string go in as ANSI copies. The assembled line comes
    ''' out through szOutputMICR, raw memory that the caller allocates and later reads as a string.
    ''' </summary>
    Private Declare Function ampAssembleMICR64_DLL Lib "AMPLIB64.DLL" Alias "ampAssembleMICR" (ByVal szAuxOnUs As String, ByVal szEPC As String, ByVal szRoute As String, ByVal szOnUs As String, ByVal szAmount As String, ByVal szTranslation As String, ByVal szOutputMICR As IntPtr) As Integer
    Private Declare Function ampAssembleMICR32_DLL Lib "AMPLIB.DLL" Alias "ampAssembleMICR" (ByVal szAuxOnUs As String, ByVal szEPC As String, ByVal szRoute As String, ByVal szOnUs As String, ByVal szAmount As String, ByVal szTranslation As String, ByVal szOutputMICR As IntPtr) As Integer
    ''' <summary>
    ''' szSource goes in as a string, while every output field is a raw IntPtr. The caller allocates
    ''' six writable buffers and converts each one after the call.
    ''' </summary>
    Private Declare Function ampFormatMICRFields64_DLL Lib "AMPLIB64.DLL" Alias "ampFormatMICRFields" (ByVal szSource As String, ByVal nFilter As Integer, ByVal szTranslate As String, ByVal szOutput As IntPtr, ByVal szAuxOnUs As IntPtr, ByVal szEPC As IntPtr, ByVal szRoute As IntPtr, ByVal szOnUs As IntPtr, ByVal szAmount As IntPtr) As Integer
    Private Declare Function ampFormatMICRFields32_DLL Lib "AMPLIB.DLL" Alias "ampFormatMICRFields" (ByVal szSource As String, ByVal nFilter As Integer, ByVal szTranslate As String, ByVal szOutput As IntPtr, ByVal szAuxOnUs As IntPtr, ByVal szEPC As IntPtr, ByVal szRoute As IntPtr, ByVal szOnUs As IntPtr, ByVal szAmount As IntPtr) As Integer
    ''' <summary>
    ''' Binds the same export as ampFormatMICRFields, but with szTranslate as a raw IntPtr. The
    ''' caller controls that argument's memory and encoding, or can pass IntPtr.Zero.
    ''' </summary>
    Private Declare Function ampFormatMICRFieldsAlt64_DLL Lib "AMPLIB64.DLL" Alias "ampFormatMICRFields" (ByVal szSource As String, ByVal nFilter As Integer, ByVal szTranslate As IntPtr, ByVal szOutput As IntPtr, ByVal szAuxOnUs As IntPtr, ByVal szEPC As IntPtr, ByVal szRoute As IntPtr, ByVal szOnUs As IntPtr, ByVal szAmount As IntPtr) As Integer
    Private Declare Function ampFormatMICRFieldsAlt32_DLL Lib "AMPLIB.DLL" Alias "ampFormatMICRFields" (ByVal szSource As String, ByVal nFilter As Integer, ByVal szTranslate As IntPtr, ByVal szOutput As IntPtr, ByVal szAuxOnUs As IntPtr, ByVal szEPC As IntPtr, ByVal szRoute As IntPtr, ByVal szOnUs As IntPtr, ByVal szAmount As IntPtr) As Integer
    ''' <summary>
    ''' pBarArgs and pPage are structures passed ByRef. BarOutAddress and BufferAddress are raw
    ''' memory the caller owns. ampGetBarCodeData takes the same BarOutAddress and pPage, so those
    ''' values are kept after this call.
    ''' </summary>
    Private Declare Function ampReadBar64_DLL Lib "AMPLIB64.DLL" Alias "ampReadBar" (ByVal pWorkImage As IntPtr, ByRef pBarArgs As ampBarArgs, ByVal BarOutAddress As IntPtr, ByVal BufferAddress As IntPtr, ByRef pPage As ampBarPageInfo) As Integer
    Private Declare Function ampReadBar32_DLL Lib "AMPLIB.DLL" Alias "ampReadBar" (ByVal pWorkImage As IntPtr, ByRef pBarArgs As ampBarArgs, ByVal BarOutAddress As IntPtr, ByVal BufferAddress As IntPtr, ByRef pPage As ampBarPageInfo) As Integer
    ''' <summary>
    ''' Number picks which result to fetch from the BarOutAddress and pPage that ampReadBar used.
    ''' The text goes into szAscii, caller memory, and the details into the ByRef pBarCodeInfo.
    ''' </summary>
    Private Declare Function ampGetBarCodeData64_DLL Lib "AMPLIB64.DLL" Alias "ampGetBarCodeData" (ByVal BarOutAddress As IntPtr, ByRef pPage As ampBarPageInfo, ByVal Number As Integer, ByVal state As Integer, ByVal szAscii As IntPtr, ByRef pBarCodeInfo As ampBarCodeInfo) As Integer
    Private Declare Function ampGetBarCodeData32_DLL Lib "AMPLIB.DLL" Alias "ampGetBarCodeData" (ByVal BarOutAddress As IntPtr, ByRef pPage As ampBarPageInfo, ByVal Number As Integer, ByVal state As Integer, ByVal szAscii As IntPtr, ByRef pBarCodeInfo As ampBarCodeInfo) As Integer
    ''' <summary>
    ''' The DIB handle comes back through the ByRef pHandle. Direction is an Integer passed
    ''' unchanged.
    ''' </summary>
    Private Declare Function ampCreateDIB64_DLL Lib "AMPLIB64.DLL" Alias "ampCreateDIB" (ByVal pWorkImage As IntPtr, ByRef pHandle As IntPtr, ByVal Direction As Integer) As Integer
    Private Declare Function ampCreateDIB32_DLL Lib "AMPLIB.DLL" Alias "ampCreateDIB" (ByVal pWorkImage As IntPtr, ByRef pHandle As IntPtr, ByVal Direction As Integer) As Integer
    ''' <summary>
    ''' Has the same signature as ampCreateDIB under a separate export. The handle returned is
    ''' whatever that export produces.
    ''' </summary>
    Private Declare Function ampCreateDIBSection64_DLL Lib "AMPLIB64.DLL" Alias "ampCreateDIBSection" (ByVal pWorkImage As IntPtr, ByRef pHandle As IntPtr, ByVal Direction As Integer) As Integer
    Private Declare Function ampCreateDIBSection32_DLL Lib "AMPLIB.DLL" Alias "ampCreateDIBSection" (ByVal pWorkImage As IntPtr, ByRef pHandle As IntPtr, ByVal Direction As Integer) As Integer
    ''' <summary>
    ''' pbmi is a ByRef IntPtr, so the native side receives the address of the caller's pointer
    ''' variable rather than the pointer itself. pBits is passed directly.
    ''' </summary>
    Private Declare Function ampLoadDIB64_DLL Lib "AMPLIB64.DLL" Alias "ampLoadDIB" (ByVal pWorkImage As IntPtr, ByRef pbmi As IntPtr, ByVal pBits As IntPtr, ByVal lStyle As Integer, ByVal lThreshold As Integer) As Integer
    Private Declare Function ampLoadDIB32_DLL Lib "AMPLIB.DLL" Alias "ampLoadDIB" (ByVal pWorkImage As IntPtr, ByRef pbmi As IntPtr, ByVal pBits As IntPtr, ByVal lStyle As Integer, ByVal lThreshold As Integer) As Integer
    ''' <summary>
    ''' Takes an existing DIB handle by value, plus the same lStyle and lThreshold as ampLoadDIB.
    ''' </summary>
    Private Declare Function ampLoadDIBHandle64_DLL Lib "AMPLIB64.DLL" Alias "ampLoadDIBHandle" (ByVal pWorkImage As IntPtr, ByVal HDIB As IntPtr, ByVal lStyle As Integer, ByVal lThreshold As Integer) As Integer
    Private Declare Function ampLoadDIBHandle32_DLL Lib "AMPLIB.DLL" Alias "ampLoadDIBHandle" (ByVal pWorkImage As IntPtr, ByVal HDIB As IntPtr, ByVal lStyle As Integer, ByVal lThreshold As Integer) As Integer
    ''' <summary>
    ''' Same shape as ampLoadDIBHandle, but the handle goes to the DIB-section export instead.
    ''' </summary>
    Private Declare Function ampLoadDIBSectionHandle64_DLL Lib "AMPLIB64.DLL" Alias "ampLoadDIBSectionHandle" (ByVal pWorkImage As IntPtr, ByVal HDIBSection As IntPtr, ByVal lStyle As Integer, ByVal lThreshold As Integer) As Integer
    Private Declare Function ampLoadDIBSectionHandle32_DLL Lib "AMPLIB.DLL" Alias "ampLoadDIBSectionHandle" (ByVal pWorkImage As IntPtr, ByVal HDIBSection As IntPtr, ByVal lStyle As Integer, ByVal lThreshold As Integer) As Integer
    ''' <summary>
    ''' hwnd is the window handle passed with the clipboard request, and an empty clipboard has its
    ''' own code, ampERR_CLIPBOARDEMPTY (54).
    ''' </summary>
    Private Declare Function ampLoadClipboard64_DLL Lib "AMPLIB64.DLL" Alias "ampLoadClipboard" (ByVal pWorkImage As IntPtr, ByVal hwnd As IntPtr) As Integer
    Private Declare Function ampLoadClipboard32_DLL Lib "AMPLIB.DLL" Alias "ampLoadClipboard" (ByVal pWorkImage As IntPtr, ByVal hwnd As IntPtr) As Integer
    Private Declare Function ampLoadClipboardBitmap64_DLL Lib "AMPLIB64.DLL" Alias "ampLoadClipboardBitmap" (ByVal pWorkImage As IntPtr, ByVal hwnd As IntPtr) As Integer
    Private Declare Function ampLoadClipboardBitmap32_DLL Lib "AMPLIB.DLL" Alias "ampLoadClipboardBitmap" (ByVal pWorkImage As IntPtr, ByVal hwnd As IntPtr) As Integer
    ''' <summary>
    ''' Takes the same two arguments as the clipboard load calls, an image handle and a window
    ''' handle, under its own export.
    ''' </summary>
    Private Declare Function ampSaveClipboard64_DLL Lib "AMPLIB64.DLL" Alias "ampSaveClipboard" (ByVal pWorkImage As IntPtr, ByVal hwnd As IntPtr) As Integer
    Private Declare Function ampSaveClipboard32_DLL Lib "AMPLIB.DLL" Alias "ampSaveClipboard" (ByVal pWorkImage As IntPtr, ByVal hwnd As IntPtr) As Integer
    ''' <summary>
    ''' BBRev comes back ByRef. pCType and pFType are ANSI strings passed by value.
    ''' </summary>
    Private Declare Function ampGetImageInfo64_DLL Lib "AMPLIB64.DLL" Alias "ampGetImageInfo" (ByVal pWorkImage As IntPtr, ByVal pCType As String, ByVal pFType As String, ByRef BBRev As Integer) As Integer
    Private Declare Function ampGetImageInfo32_DLL Lib "AMPLIB.DLL" Alias "ampGetImageInfo" (ByVal pWorkImage As IntPtr, ByVal pCType As String, ByVal pFType As String, ByRef BBRev As Integer) As Integer
    ''' <summary>
    ''' The rectangle is passed ByVal, so the native side gets its own copy and cannot change the
    ''' caller's ampRECT. The handle comes back through pHandle.
    ''' </summary>
    Private Declare Function ampCreateScaledDIB64_DLL Lib "AMPLIB64.DLL" Alias "ampCreateScaledDIB" (ByVal pWorkImage As IntPtr, ByRef pHandle As IntPtr, ByVal Rectangle As ampRECT) As Integer
    Private Declare Function ampCreateScaledDIB32_DLL Lib "AMPLIB.DLL" Alias "ampCreateScaledDIB" (ByVal pWorkImage As IntPtr, ByRef pHandle As IntPtr, ByVal Rectangle As ampRECT) As Integer
    Private Declare Function ampScanSelect64_DLL Lib "AMPLIB64.DLL" Alias "ampScanSelect" (ByVal hwnd As IntPtr) As Integer
    Private Declare Function ampScanSelect32_DLL Lib "AMPLIB.DLL" Alias "ampScanSelect" (ByVal hwnd As IntPtr) As Integer
    ''' <summary>
    ''' Takes the window handle and nCalibrate, an Integer passed unchanged. A connected,
    ''' initialized scanner has its own status code, ampERR_SCANNEROPEN (119).
    ''' </summary>
    Private Declare Function ampScanOpen64_DLL Lib "AMPLIB64.DLL" Alias "ampScanOpen" (ByVal hwnd As IntPtr, ByVal nCalibrate As Integer) As Integer
    Private Declare Function ampScanOpen32_DLL Lib "AMPLIB.DLL" Alias "ampScanOpen" (ByVal hwnd As IntPtr, ByVal nCalibrate As Integer) As Integer
    Private Declare Function ampScanClose64_DLL Lib "AMPLIB64.DLL" Alias "ampScanClose" () As Integer
    Private Declare Function ampScanClose32_DLL Lib "AMPLIB.DLL" Alias "ampScanClose" () As Integer
    Private Declare Function ampScanScanner64_DLL Lib "AMPLIB64.DLL" Alias "ampScanScanner" () As Integer
    Private Declare Function ampScanScanner32_DLL Lib "AMPLIB.DLL" Alias "ampScanScanner" () As Integer
    ''' <summary>
    ''' Takes only the target work-image handle. ampScanPages, by contrast, takes no arguments at
    ''' all.
    ''' </summary>
    Private Declare Function ampScanPage64_DLL Lib "AMPLIB64.DLL" Alias "ampScanPage" (ByVal pWorkImage As IntPtr) As Integer
    Private Declare Function ampScanPage32_DLL Lib "AMPLIB.DLL" Alias "ampScanPage" (ByVal pWorkImage As IntPtr) As Integer
    Private Declare Function ampScanPages64_DLL Lib "AMPLIB64.DLL" Alias "ampScanPages" () As Integer
    Private Declare Function ampScanPages32_DLL Lib "AMPLIB.DLL" Alias "ampScanPages" () As Integer
    ''' <summary>
    ''' The sensor state comes back through ByRef pSensor. No paper or a device that is not ready is
    ''' reported as ampERR_PAPERSENSE (120).
    ''' </summary>
    Private Declare Function ampScanSensor64_DLL Lib "AMPLIB64.DLL" Alias "ampScanSensor" (ByRef pSensor As Integer) As Integer
    Private Declare Function ampScanSensor32_DLL Lib "AMPLIB.DLL" Alias "ampScanSensor" (ByRef pSensor As Integer) As Integer
    ''' <summary>
    ''' p2 and p4 are raw IntPtrs placed between the two image handles. pMicrInfo and pScanInfo are
    ''' structures passed ByRef. szResults is an ANSI string passed by value.
    ''' </summary>
    Private Declare Function ampScanCheck64_DLL Lib "AMPLIB64.DLL" Alias "ampScanCheck" (ByVal hwnd As IntPtr, ByVal pWorkImage As IntPtr, ByVal p2 As IntPtr, ByVal pWorkImage2 As IntPtr, ByVal p4 As IntPtr, ByRef pMicrInfo As ampMICRINFO, ByRef pScanInfo As ampScanCheckInfo, ByVal szResults As String) As Integer
    Private Declare Function ampScanCheck32_DLL Lib "AMPLIB.DLL" Alias "ampScanCheck" (ByVal hwnd As IntPtr, ByVal pWorkImage As IntPtr, ByVal p2 As IntPtr, ByVal pWorkImage2 As IntPtr, ByVal p4 As IntPtr, ByRef pMicrInfo As ampMICRINFO, ByRef pScanInfo As ampScanCheckInfo, ByVal szResults As String) As Integer
    ''' <summary>
    ''' The margins are in the order top, left, bottom, right, not top, right, bottom, left, so
    ''' copying them from a rectangle type needs reordering.
    ''' </summary>
    Private Declare Function ampSetImageMargins64_DLL Lib "AMPLIB64.DLL" Alias "ampSetImageMargins" (ByVal pWorkImage As IntPtr, ByVal mtop As Integer, ByVal mleft As Integer, ByVal mbot As Integer, ByVal mright As Integer) As Integer
    Private Declare Function ampSetImageMargins32_DLL Lib "AMPLIB.DLL" Alias "ampSetImageMargins" (ByVal pWorkImage As IntPtr, ByVal mtop As Integer, ByVal mleft As Integer, ByVal mbot As Integer, ByVal mright As Integer) As Integer
    ''' <summary>
    ''' A Sub with no length argument: szMsg is raw caller memory, and this call gives the native
    ''' side no bound on how much it may write there.
    ''' </summary>
    Private Declare Sub ampGetMessageText64_DLL Lib "AMPLIB64.DLL" Alias "ampGetMessageText" (ByVal n As Integer, ByVal szMsg As IntPtr)
    Private Declare Sub ampGetMessageText32_DLL Lib "AMPLIB.DLL" Alias "ampGetMessageText" (ByVal n As Integer, ByVal szMsg As IntPtr)
    Private Declare Sub ampTraceVB64_DLL Lib "AMPLIB64.DLL" Alias "ampTraceVB" (ByVal mStr As String)
    Private Declare Sub ampTraceVB32_DLL Lib "AMPLIB.DLL" Alias "ampTraceVB" (ByVal mStr As String)
    ''' <summary>
    ''' An Object parameter is marshaled as a COM VARIANT by default, so the native side receives a
    ''' VARIANT that holds whatever value was boxed.
    ''' </summary>
    Private Declare Sub ampTraceVB1i64_DLL Lib "AMPLIB64.DLL" Alias "ampTraceVB1i" (ByVal mStr As String, ByVal i As Object)
    Private Declare Sub ampTraceVB1i32_DLL Lib "AMPLIB.DLL" Alias "ampTraceVB1i" (ByVal mStr As String, ByVal i As Object)
    ''' <summary>
    ''' Arg is ByRef, so the native side receives the address of the caller's Integer variable.
    ''' </summary>
    Private Declare Function ampGetAddressOfArg64_DLL Lib "AMPLIB64.DLL" Alias "ampGetAddressOfArg" (ByRef Arg As Integer) As Integer
    Private Declare Function ampGetAddressOfArg32_DLL Lib "AMPLIB.DLL" Alias "ampGetAddressOfArg" (ByRef Arg As Integer) As Integer
    Private Declare Function ampInitSecurity64_DLL Lib "AMPLIB64.DLL" Alias "ampInitSecurity" () As Integer
    Private Declare Function ampInitSecurity32_DLL Lib "AMPLIB.DLL" Alias "ampInitSecurity" () As Integer
    ''' <summary>
    ''' ProdNumb, p1 and p2 are signed Integers here, while the file-based enable calls below take
    ''' their two trailing values as UInteger.
    ''' </summary>
    Private Declare Function ampSecurityEnableApps64_DLL Lib "AMPLIB64.DLL" Alias "ampSecurityEnableApps" (ByVal ProdNumb As Integer, ByVal UserLicName As String, ByVal p1 As Integer, ByVal p2 As Integer) As Integer
    Private Declare Function ampSecurityEnableApps32_DLL Lib "AMPLIB.DLL" Alias "ampSecurityEnableApps" (ByVal ProdNumb As Integer, ByVal UserLicName As String, ByVal p1 As Integer, ByVal p2 As Integer) As Integer
    Private Declare Function ampGetIniPathName64_DLL Lib "AMPLIB64.DLL" Alias "ampGetIniPathName" (ByRef Arg As Integer) As Integer
    Private Declare Function ampGetIniPathName32_DLL Lib "AMPLIB.DLL" Alias "ampGetIniPathName" (ByRef Arg As Integer) As Integer
    ''' <summary>
    ''' Takes only the image and the ANSI option and type strings. ampDecompressData carries no
    ''' format arguments of its own, so it is called on the same work image that went through this
    ''' call.
    ''' </summary>
    Private Declare Function ampStartDecompressData64_DLL Lib "AMPLIB64.DLL" Alias "ampStartDecompressData" (ByVal pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String) As Integer
    Private Declare Function ampStartDecompressData32_DLL Lib "AMPLIB.DLL" Alias "ampStartDecompressData" (ByVal pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String) As Integer
    ''' <summary>
    ''' In the 64-bit form pData is a Long, so the caller passes the address as a 64-bit number, for
    ''' example from IntPtr.ToInt64. The 32-bit form below takes an IntPtr.
    ''' </summary>
    Private Declare Function ampDecompressData64_DLL Lib "AMPLIB64.DLL" Alias "ampDecompressData" (ByVal pWorkImage As IntPtr, ByVal pData As Long, ByVal iCountW As Integer) As Integer
    Private Declare Function ampDecompressData32_DLL Lib "AMPLIB.DLL" Alias "ampDecompressData" (ByVal pWorkImage As IntPtr, ByVal pData As IntPtr, ByVal iCountW As Integer) As Integer
    ''' <summary>
    ''' Like ampStartDecompressData, but with kdy added. The per-buffer call ampCompressData takes
    ''' no format arguments, so the same work image is passed to both calls.
    ''' </summary>
    Private Declare Function ampStartCompressData64_DLL Lib "AMPLIB64.DLL" Alias "ampStartCompressData" (ByVal pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal kdy As Integer) As Integer
    Private Declare Function ampStartCompressData32_DLL Lib "AMPLIB.DLL" Alias "ampStartCompressData" (ByVal pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal kdy As Integer) As Integer
    ''' <summary>
    ''' BufSizeW gives the capacity of pData. pCountW is an address, not a ByRef, so the caller
    ''' supplies writable memory for the count and reads it there. In the 64-bit form both addresses
    ''' are Longs.
    ''' </summary>
    Private Declare Function ampCompressData64_DLL Lib "AMPLIB64.DLL" Alias "ampCompressData" (ByVal pWorkImage As IntPtr, ByVal pData As Long, ByVal BufSizeW As Integer, ByVal pCountW As Long) As Integer
    Private Declare Function ampCompressData32_DLL Lib "AMPLIB.DLL" Alias "ampCompressData" (ByVal pWorkImage As IntPtr, ByVal pData As IntPtr, ByVal BufSizeW As Integer, ByVal pCountW As IntPtr) As Integer
    ''' <summary>
    ''' annotateROI is ByRef, so the native side receives the caller's rectangle and can write a
    ''' changed region back into it.
    ''' </summary>
    Private Declare Function ampAnnotateImage64_DLL Lib "AMPLIB64.DLL" Alias "ampAnnotateImage" (ByVal pWorkImage As IntPtr, ByVal pszData As String, ByVal pszFont As String, ByVal pszOpts As String, ByRef annotateROI As ampRECT) As Integer
    Private Declare Function ampAnnotateImage32_DLL Lib "AMPLIB.DLL" Alias "ampAnnotateImage" (ByVal pWorkImage As IntPtr, ByVal pszData As String, ByVal pszFont As String, ByVal pszOpts As String, ByRef annotateROI As ampRECT) As Integer
    ''' <summary>
    ''' HWND, Options and Copies are passed by value along with the image. Failure is reported as
    ''' ampERR_PRINTFAIL (60), and margins as ampERR_MARGINS (73).
    ''' </summary>
    Private Declare Function ampPrintImage64_DLL Lib "AMPLIB64.DLL" Alias "ampPrintImage" (ByVal pWorkImage As IntPtr, ByVal HWND As IntPtr, ByVal Options As Integer, ByVal Copies As Integer) As Integer
    Private Declare Function ampPrintImage32_DLL Lib "AMPLIB.DLL" Alias "ampPrintImage" (ByVal pWorkImage As IntPtr, ByVal HWND As IntPtr, ByVal Options As Integer, ByVal Copies As Integer) As Integer
    ''' <summary>
    ''' Takes the save arguments of ampSaveImage followed by three ANSI strings for the stamp text,
    ''' font and options, and a last Integer passed by value.
    ''' </summary>
    Private Declare Function ampSaveImageWithBates64_DLL Lib "AMPLIB64.DLL" Alias "ampSaveImageWithBates" (ByVal pWorkImage As IntPtr, ByVal szFileName As String, ByVal szOpts As String, ByVal szFtypeArg As String, ByVal kdy As Integer, ByVal szBatesData As String, ByVal szFont As String, ByVal szBatesOpts As String, ByVal ampRECT As Integer) As Integer
    Private Declare Function ampSaveImageWithBates32_DLL Lib "AMPLIB.DLL" Alias "ampSaveImageWithBates" (ByVal pWorkImage As IntPtr, ByVal szFileName As String, ByVal szOpts As String, ByVal szFtypeArg As String, ByVal kdy As Integer, ByVal szBatesData As String, ByVal szFont As String, ByVal szBatesOpts As String, ByVal ampRECT As Integer) As Integer
    ''' <summary>
    ''' Takes only the image handle. ampGetBatesStamp below has the same signature, so only the name
    ''' separates the two calls.
    ''' </summary>
    Private Declare Function ampRemoveBatesStamp64_DLL Lib "AMPLIB64.DLL" Alias "ampRemoveBatesStamp" (ByVal pWorkImage As IntPtr) As Integer
    Private Declare Function ampRemoveBatesStamp32_DLL Lib "AMPLIB.DLL" Alias "ampRemoveBatesStamp" (ByVal pWorkImage As IntPtr) As Integer
    Private Declare Function ampGetBatesStamp64_DLL Lib "AMPLIB64.DLL" Alias "ampGetBatesStamp" (ByVal pWorkImage As IntPtr) As Integer
    Private Declare Function ampGetBatesStamp32_DLL Lib "AMPLIB.DLL" Alias "ampGetBatesStamp" (ByVal pWorkImage As IntPtr) As Integer
    ''' <summary>
    ''' szName is a raw IntPtr, so the caller supplies the name in memory it has prepared. The four
    ''' version parts come back through separate ByRef Integers.
    ''' </summary>
    Private Declare Function ampGetFileVersion64_DLL Lib "AMPLIB64.DLL" Alias "ampGetFileVersion" (ByVal szName As IntPtr, ByRef Major1 As Integer, ByRef Major2 As Integer, ByRef Minor1 As Integer, ByRef Minor2 As Integer) As Integer
    Private Declare Function ampGetFileVersion32_DLL Lib "AMPLIB.DLL" Alias "ampGetFileVersion" (ByVal szName As IntPtr, ByRef Major1 As Integer, ByRef Major2 As Integer, ByRef Minor1 As Integer, ByRef Minor2 As Integer) As Integer
    ''' <summary>
    ''' ExpDate comes back as an Integer through ByRef, and pLicData is a structure filled by
    ''' reference.
    ''' </summary>
    Private Declare Function ampGetLicenseInfo64_DLL Lib "AMPLIB64.DLL" Alias "ampGetLicenseInfo" (ByRef ExpDate As Integer, ByRef pLicData As ampLICENSEINFO) As Integer
    Private Declare Function ampGetLicenseInfo32_DLL Lib "AMPLIB.DLL" Alias "ampGetLicenseInfo" (ByRef ExpDate As Integer, ByRef pLicData As ampLICENSEINFO) As Integer
    ''' <summary>
    ''' nSizeReport tells the native side how much room szReport has, so it is kept no larger than
    ''' the string that is passed.
    ''' </summary>
    Private Declare Function ampHashFile64_DLL Lib "AMPLIB64.DLL" Alias "ampHashFile" (ByVal szFileName As String, ByVal szReport As String, ByVal nSizeReport As Integer) As Integer
    Private Declare Function ampHashFile32_DLL Lib "AMPLIB.DLL" Alias "ampHashFile" (ByVal szFileName As String, ByVal szReport As String, ByVal nSizeReport As Integer) As Integer
    ''' <summary>
    ''' nOffset and nLength are Integers, so only the first 2147483647 bytes of a file can be
    ''' addressed.
    ''' </summary>
    Private Declare Function ampHashFileBlob64_DLL Lib "AMPLIB64.DLL" Alias "ampHashFileBlob" (ByVal szFileName As String, ByVal nOffset As Integer, ByVal nLength As Integer, ByVal szReport As String, ByVal nSizeReport As Integer) As Integer
    Private Declare Function ampHashFileBlob32_DLL Lib "AMPLIB.DLL" Alias "ampHashFileBlob" (ByVal szFileName As String, ByVal nOffset As Integer, ByVal nLength As Integer, ByVal szReport As String, ByVal nSizeReport As Integer) As Integer
    ''' <summary>
    ''' Source handle first, destination second. Unlike ampGrayScaleResolution, no resolution or
    ''' size is given, so the result depends only on the two images.
    ''' </summary>
    Private Declare Function ampGrayQuickScaleImage64_DLL Lib "AMPLIB64.DLL" Alias "ampGrayQuickScaleImage" (ByVal pSrcImage As IntPtr, ByVal pDestImage As IntPtr) As Integer
    Private Declare Function ampGrayQuickScaleImage32_DLL Lib "AMPLIB.DLL" Alias "ampGrayQuickScaleImage" (ByVal pSrcImage As IntPtr, ByVal pDestImage As IntPtr) As Integer
    ''' <summary>
    ''' pampMI and pCarInfo are structures passed ByRef. The four ROI values come back through ByRef
    ''' Integers that the caller supplies.
    ''' </summary>
    Private Declare Function ampReadMicrRemit64_DLL Lib "AMPLIB64.DLL" Alias "ampReadMicrRemit" (ByVal pWorkImage As IntPtr, ByRef pampMI As ampMICRINFO, ByRef pCarInfo As ampCARINFO, ByRef pXRoi As Integer, ByRef pYRoi As Integer, ByRef pDXRoi As Integer, ByRef pDYRoi As Integer) As Integer
    Private Declare Function ampReadMicrRemit32_DLL Lib "AMPLIB.DLL" Alias "ampReadMicrRemit" (ByVal pWorkImage As IntPtr, ByRef pampMI As ampMICRINFO, ByRef pCarInfo As ampCARINFO, ByRef pXRoi As Integer, ByRef pYRoi As Integer, ByRef pDXRoi As Integer, ByRef pDYRoi As Integer) As Integer
    ''' <summary>
    ''' Same as ampReadMicrRemit with nRetry inserted by value before the four ROI outputs, so the
    ''' ROI arguments shift one place to the right.
    ''' </summary>
    Private Declare Function ampReadMicrRemitEx64_DLL Lib "AMPLIB64.DLL" Alias "ampReadMicrRemitEx" (ByVal pWorkImage As IntPtr, ByRef pampMI As ampMICRINFO, ByRef pCarInfo As ampCARINFO, ByVal nRetry As Integer, ByRef pXRoi As Integer, ByRef pYRoi As Integer, ByRef pDXRoi As Integer, ByRef pDYRoi As Integer) As Integer
    Private Declare Function ampReadMicrRemitEx32_DLL Lib "AMPLIB.DLL" Alias "ampReadMicrRemitEx" (ByVal pWorkImage As IntPtr, ByRef pampMI As ampMICRINFO, ByRef pCarInfo As ampCARINFO, ByVal nRetry As Integer, ByRef pXRoi As Integer, ByRef pYRoi As Integer, ByRef pDXRoi As Integer, ByRef pDYRoi As Integer) As Integer
    ''' <summary>
    ''' One ampREDACTINFO is passed by reference, nStyle by value, and the count comes back through
    ''' ByRef nRedactCount.
    ''' </summary>
    Private Declare Function ampReadMicrAutoRedact64_DLL Lib "AMPLIB64.DLL" Alias "ampReadMicrAutoRedact" (ByVal pWorkImage As IntPtr, ByRef pampMI As ampMICRINFO, ByRef pRedactInfo As ampREDACTINFO, ByVal nStyle As Integer, ByRef nRedactCount As Integer) As Integer
    Private Declare Function ampReadMicrAutoRedact32_DLL Lib "AMPLIB.DLL" Alias "ampReadMicrAutoRedact" (ByVal pWorkImage As IntPtr, ByRef pampMI As ampMICRINFO, ByRef pRedactInfo As ampREDACTINFO, ByVal nStyle As Integer, ByRef nRedactCount As Integer) As Integer
    Private Declare Function ampForceToChangePoint64_DLL Lib "AMPLIB64.DLL" Alias "ampForceToChangePoint" (ByVal pWorkImage As IntPtr) As Integer
    Private Declare Function ampForceToChangePoint32_DLL Lib "AMPLIB.DLL" Alias "ampForceToChangePoint" (ByVal pWorkImage As IntPtr) As Integer
    ''' <summary>
    ''' Both folders are ANSI strings passed by value, the same pair that the 2020 enable calls add
    ''' to their arguments.
    ''' </summary>
    Private Declare Function ampRefreshLicense64_DLL Lib "AMPLIB64.DLL" Alias "ampRefreshLicense" (ByVal primaryFolder As String, ByVal secondaryFolder As String) As Integer
    Private Declare Function ampRefreshLicense32_DLL Lib "AMPLIB.DLL" Alias "ampRefreshLicense" (ByVal primaryFolder As String, ByVal secondaryFolder As String) As Integer
    ''' <summary>
    ''' dwP1 and dwP2 are UInteger, so values from 2147483648 to 4294967295 pass without being
    ''' reinterpreted as negative.
    ''' </summary>
    Private Declare Function ampSecurityEnableAppsFile64_DLL Lib "AMPLIB64.DLL" Alias "ampSecurityEnableAppsFile" (ByVal fileName As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal dwP1 As UInteger, ByVal dwP2 As UInteger) As Integer
    Private Declare Function ampSecurityEnableAppsFile32_DLL Lib "AMPLIB.DLL" Alias "ampSecurityEnableAppsFile" (ByVal fileName As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal dwP1 As UInteger, ByVal dwP2 As UInteger) As Integer
    ''' <summary>
    ''' The arguments of ampSecurityEnableAppsFile followed by the two folder strings that
    ''' ampRefreshLicense takes.
    ''' </summary>
    Private Declare Function ampSecurityEnableAppsFile202064_DLL Lib "AMPLIB64.DLL" Alias "ampSecurityEnableAppsFile2020" (ByVal fileName As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal dwP1 As UInteger, ByVal dwP2 As UInteger, ByVal primaryFolder As String, ByVal secondaryFolder As String) As Integer
    Private Declare Function ampSecurityEnableAppsFile202032_DLL Lib "AMPLIB.DLL" Alias "ampSecurityEnableAppsFile2020" (ByVal fileName As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal dwP1 As UInteger, ByVal dwP2 As UInteger, ByVal primaryFolder As String, ByVal secondaryFolder As String) As Integer
    ''' <summary>
    ''' Only wcLicDir is marshaled as UTF-16 (LPWStr). UserDefName stays ANSI, so only the directory
    ''' path keeps characters outside the system code page.
    ''' </summary>
    Private Declare Function ampSecurityEnableAppsFileWc64_DLL Lib "AMPLIB64.DLL" Alias "ampSecurityEnableAppsFileWc" (<MarshalAs(UnmanagedType.LPWStr)> ByVal wcLicDir As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal dwP1 As UInteger, ByVal dwP2 As UInteger) As Integer
    Private Declare Function ampSecurityEnableAppsFileWc32_DLL Lib "AMPLIB.DLL" Alias "ampSecurityEnableAppsFileWc" (<MarshalAs(UnmanagedType.LPWStr)> ByVal wcLicDir As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal dwP1 As UInteger, ByVal dwP2 As UInteger) As Integer
    ''' <summary>
    ''' The wide-path form of ampSecurityEnableAppsFile2020. wcLicDir is UTF-16, while the name and
    ''' the two folder strings are still converted to ANSI.
    ''' </summary>
    Private Declare Function ampSecurityEnableAppsFileWc202064_DLL Lib "AMPLIB64.DLL" Alias "ampSecurityEnableAppsFileWc2020" (<MarshalAs(UnmanagedType.LPWStr)> ByVal wcLicDir As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal dwP1 As UInteger, ByVal dwP2 As UInteger, ByVal primaryFolder As String, ByVal secondaryFolder As String) As Integer
    Private Declare Function ampSecurityEnableAppsFileWc202032_DLL Lib "AMPLIB.DLL" Alias "ampSecurityEnableAppsFileWc2020" (<MarshalAs(UnmanagedType.LPWStr)> ByVal wcLicDir As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal dwP1 As UInteger, ByVal dwP2 As UInteger, ByVal primaryFolder As String, ByVal secondaryFolder As String) As Integer
    ''' <summary>
    ''' Destination resolution is an Integer, while the width and height in inches are Doubles, so
    ''' fractional inch sizes pass without rounding.
    ''' </summary>
    Private Declare Function ampThresholdImage64_DLL Lib "AMPLIB64.DLL" Alias "ampThresholdImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal nDestRes As Integer, ByVal dblInchesWidth As Double, ByVal dblInchesHeight As Double, ByVal nType As Integer) As Integer
    Private Declare Function ampThresholdImage32_DLL Lib "AMPLIB.DLL" Alias "ampThresholdImage" (ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal nDestRes As Integer, ByVal dblInchesWidth As Double, ByVal dblInchesHeight As Double, ByVal nType As Integer) As Integer
    ''' <summary>
    ''' Takes no arguments, so whatever it checks is about the library and the calling thread, not
    ''' about an image.
    ''' </summary>
    Private Declare Function ampCheckDLLThreadAttach64_DLL Lib "AMPLIB64.DLL" Alias "ampCheckDLLThreadAttach" () As Integer
    Private Declare Function ampCheckDLLThreadAttach32_DLL Lib "AMPLIB.DLL" Alias "ampCheckDLLThreadAttach" () As Integer
    ''' <summary>
    ''' Two field descriptions, each with type, symbology mask, checksum flag and minimum and
    ''' maximum length, are passed by value. Detection, rotation, side, lengths and each field's box
    ''' come back through ByRef Integers, and the field text goes into two raw buffers owned by the
    ''' caller. In the 64-bit form the masks are Long, and in the 32-bit form they are Integer.
    ''' </summary>
    Private Declare Function ampDetectCoupon64_DLL Lib "AMPLIB64.DLL" Alias "ampDetectCoupon" (ByVal pFrontImage As IntPtr, ByVal pBackImage As IntPtr, ByVal nForceResolution As Integer, ByVal nFieldsCount As Integer, ByRef pnDetected As Integer, ByRef pnRotated180 As Integer, ByRef pnSide As Integer, ByVal nFieldType1 As Integer, ByVal dwSymbologyMask1 As Long, ByVal bChecksum1 As Integer, ByVal nMinLength1 As Integer, ByVal nMaxLength1 As Integer, ByVal nFieldType2 As Integer, ByVal dwSymbologyMask2 As Long, ByVal bCheckSum2 As Integer, ByVal nMinLength2 As Integer, ByVal nMaxLength2 As Integer, ByRef pnLengthField1 As Integer, ByRef pnLengthField2 As Integer, ByVal pbyFieldResults1 As IntPtr, ByVal pbyFieldResults2 As IntPtr, ByRef pnDx1 As Integer, ByRef pnDy1 As Integer, ByRef pnX1 As Integer, ByRef pnY1 As Integer, ByRef pnDx2 As Integer, ByRef pnDy2 As Integer, ByRef pnX2 As Integer, ByRef pnY2 As Integer) As Integer
    Private Declare Function ampDetectCoupon32_DLL Lib "AMPLIB.DLL" Alias "ampDetectCoupon" (ByVal pFrontImage As IntPtr, ByVal pBackImage As IntPtr, ByVal nForceResolution As Integer, ByVal nFieldsCount As Integer, ByRef pnDetected As Integer, ByRef pnRotated180 As Integer, ByRef pnSide As Integer, ByVal nFieldType1 As Integer, ByVal dwSymbologyMask1 As Integer, ByVal bChecksum1 As Integer, ByVal nMinLength1 As Integer, ByVal nMaxLength1 As Integer, ByVal nFieldType2 As Integer, ByVal dwSymbologyMask2 As Integer, ByVal bCheckSum2 As Integer, ByVal nMinLength2 As Integer, ByVal nMaxLength2 As Integer, ByRef pnLengthField1 As Integer, ByRef pnLengthField2 As Integer, ByVal pbyFieldResults1 As IntPtr, ByVal pbyFieldResults2 As IntPtr, ByRef pnDx1 As Integer, ByRef pnDy1 As Integer, ByRef pnX1 As Integer, ByRef pnY1 As Integer, ByRef pnDx2 As Integer, ByRef pnDy2 As Integer, ByRef pnX2 As Integer, ByRef pnY2 As Integer) As Integer
    ''' <summary>
    ''' pampRI is a structure filled by reference, so the caller passes a variable of that type.
    ''' </summary>
    Private Declare Function ampGetRunsInfo64_DLL Lib "AMPLIB64.DLL" Alias "ampGetRunsInfo" (ByVal pWorkImage As IntPtr, ByRef pampRI As ampRUNSINFO) As Integer
    Private Declare Function ampGetRunsInfo32_DLL Lib "AMPLIB.DLL" Alias "ampGetRunsInfo" (ByVal pWorkImage As IntPtr, ByRef pampRI As ampRUNSINFO) As Integer
    ''' <summary>
    ''' pQInfo is a raw IntPtr, so the caller allocates that memory and reads the result from it.
    ''' </summary>
    Private Declare Function ampCheckImageQuality64_DLL Lib "AMPLIB64.DLL" Alias "ampCheckImageQuality" (ByVal pWorkImage As IntPtr, ByVal pQInfo As IntPtr) As Integer
    Private Declare Function ampCheckImageQuality32_DLL Lib "AMPLIB.DLL" Alias "ampCheckImageQuality" (ByVal pWorkImage As IntPtr, ByVal pQInfo As IntPtr) As Integer

    ''' <summary>
    ''' Unlike the Private bindings above, the DeLine and EXIF Declares are Public, so code outside
    ''' this class calls them by name. Each caller then has to pick the 64 or 32 form itself. params
    ''' is a structure passed by reference, and results is caller memory.
    ''' </summary>
    Public Declare Function ampDeLine64 Lib "AMPLIB64.DLL" Alias "ampDeLine" (ByVal pWs As IntPtr, ByVal pWd As IntPtr, ByRef params As ampDELINEINFO, ByVal results As IntPtr) As Integer
    ''' <summary>
    ''' Has the same signature as ampDeLine64 under a separate export. The same params structure and
    ''' results buffer can be passed to either.
    ''' </summary>
    Public Declare Function ampDeLineEx64 Lib "AMPLIB64.DLL" Alias "ampDeLineEx" (ByVal pWs As IntPtr, ByVal pWd As IntPtr, ByRef params As ampDELINEINFO, ByVal results As IntPtr) As Integer
    Public Declare Function ampDeLine32 Lib "AMPLIB.DLL" Alias "ampDeLine" (ByVal pWs As IntPtr, ByVal pWd As IntPtr, ByRef params As ampDELINEINFO, ByVal results As IntPtr) As Integer
    Public Declare Function ampDeLineEx32 Lib "AMPLIB.DLL" Alias "ampDeLineEx" (ByVal pWs As IntPtr, ByVal pWd As IntPtr, ByRef params As ampDELINEINFO, ByVal results As IntPtr) As Integer

    ''' <summary>
    ''' Returns an opaque pointer to the image's EXIF data. Every ampGetExif_ getter below takes
    ''' that pointer as obj, so it is fetched once per image and reused.
    ''' </summary>
    Public Declare Function ampGetExif64 Lib "AMPLIB64.DLL" Alias "ampGetExif" (ByVal pWorkImage As IntPtr) As IntPtr
    ''' <summary>
    ''' Integer-valued getters return the value directly. No separate status is returned, so a value
    ''' alone does not show whether the tag was present.
    ''' </summary>
    Public Declare Function ampGetExif_Orientation64 Lib "AMPLIB64.DLL" Alias "ampGetExif_Orientation" (ByVal obj As IntPtr) As Integer
    ''' <summary>
    ''' Rational EXIF tags come back here as Doubles, so ratios such as 72/1 arrive already divided.
    ''' </summary>
    Public Declare Function ampGetExif_XResolution64 Lib "AMPLIB64.DLL" Alias "ampGetExif_XResolution" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_YResolution64 Lib "AMPLIB64.DLL" Alias "ampGetExif_YResolution" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_ResolutionUnit64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ResolutionUnit" (ByVal obj As IntPtr) As Integer
    ''' <summary>
    ''' Text getters return a raw pointer. The marshaler neither converts nor frees an IntPtr return
    ''' value. Marshal.PtrToStringAnsi turns the pointer into a string and returns Nothing when it
    ''' is IntPtr.Zero.
    ''' </summary>
    Public Declare Function ampGetExif_DateTime64 Lib "AMPLIB64.DLL" Alias "ampGetExif_DateTime" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_ImageDescription64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ImageDescription" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_Make64 Lib "AMPLIB64.DLL" Alias "ampGetExif_Make" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_Model64 Lib "AMPLIB64.DLL" Alias "ampGetExif_Model" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_Software64 Lib "AMPLIB64.DLL" Alias "ampGetExif_Software" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_Artist64 Lib "AMPLIB64.DLL" Alias "ampGetExif_Artist" (ByVal obj As IntPtr) As IntPtr
    ''' <summary>
    ''' A Sub that fills a STRING_VALUES structure passed by reference instead of returning a
    ''' pointer, so the caller declares the structure and reads its fields after the call.
    ''' </summary>
    Public Declare Sub ampGetExif_Copyright64 Lib "AMPLIB64.DLL" Alias "ampGetExif_Copyright" (ByVal obj As IntPtr, ByRef values As STRING_VALUES)
    Public Declare Function ampGetExif_ExifVersion64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ExifVersion" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_FlashPixVersion64 Lib "AMPLIB64.DLL" Alias "ampGetExif_FlashPixVersion" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_PixelXDimension64 Lib "AMPLIB64.DLL" Alias "ampGetExif_PixelXDimension" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_PixelYDimension64 Lib "AMPLIB64.DLL" Alias "ampGetExif_PixelYDimension" (ByVal obj As IntPtr) As Integer
    Public Declare Sub ampGetExif_ComponentsConfiguration64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ComponentsConfiguration" (ByVal obj As IntPtr, ByRef values As BYTE_VALUES)
    Public Declare Function ampGetExif_CompressedBitsPerPixel64 Lib "AMPLIB64.DLL" Alias "ampGetExif_CompressedBitsPerPixel" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_RelatedSoundFile64 Lib "AMPLIB64.DLL" Alias "ampGetExif_RelatedSoundFile" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_DateTimeOriginal64 Lib "AMPLIB64.DLL" Alias "ampGetExif_DateTimeOriginal" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_DateTimeDigitized64 Lib "AMPLIB64.DLL" Alias "ampGetExif_DateTimeDigitized" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_SubSecTime64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SubSecTime" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_SubSecTimeOriginal64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SubSecTimeOriginal" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_SubSecTimeDigitized64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SubSecTimeDigitized" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_ExposureTime64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ExposureTime" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FNumber64 Lib "AMPLIB64.DLL" Alias "ampGetExif_FNumber" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_ExposureProgram64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ExposureProgram" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_SpectralSensitivity64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SpectralSensitivity" (ByVal obj As IntPtr) As IntPtr
    ''' <summary>
    ''' Both returns an Integer and fills a NUMBER_VALUES structure by reference, so the caller
    ''' reads both the return value and the structure.
    ''' </summary>
    Public Declare Function ampGetExif_PhotographicSensitivity64 Lib "AMPLIB64.DLL" Alias "ampGetExif_PhotographicSensitivity" (ByVal obj As IntPtr, ByRef values As NUMBER_VALUES) As Integer
    Public Declare Function ampGetExif_SensitivityType64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SensitivityType" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_StandardOutputSensitivity64 Lib "AMPLIB64.DLL" Alias "ampGetExif_StandardOutputSensitivity" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_RecommendedExposureIndex64 Lib "AMPLIB64.DLL" Alias "ampGetExif_RecommendedExposureIndex" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_ISOSpeed64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ISOSpeed" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_ISOSpeedLatitudeyyy64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ISOSpeedLatitudeyyy" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_ISOSpeedLatitudexxx64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ISOSpeedLatitudexxx" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_ShutterSpeedValue64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ShutterSpeedValue" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_ApertureValue64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ApertureValue" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_BrightnessValue64 Lib "AMPLIB64.DLL" Alias "ampGetExif_BrightnessValue" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_ExposureBiasValue64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ExposureBiasValue" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_MaxApertureValue64 Lib "AMPLIB64.DLL" Alias "ampGetExif_MaxApertureValue" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_SubjectDistance64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SubjectDistance" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_MeteringMode64 Lib "AMPLIB64.DLL" Alias "ampGetExif_MeteringMode" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_LightSource64 Lib "AMPLIB64.DLL" Alias "ampGetExif_LightSource" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_Flash64 Lib "AMPLIB64.DLL" Alias "ampGetExif_Flash" (ByVal obj As IntPtr) As Integer
    ''' <summary>
    ''' A Sub that fills NUMBER_VALUES by reference, the same pattern SubjectLocation uses below.
    ''' </summary>
    Public Declare Sub ampGetExif_SubjectArea64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SubjectArea" (ByVal obj As IntPtr, ByRef values As NUMBER_VALUES)
    Public Declare Function ampGetExif_FocalLength64 Lib "AMPLIB64.DLL" Alias "ampGetExif_FocalLength" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FlashEnergy64 Lib "AMPLIB64.DLL" Alias "ampGetExif_FlashEnergy" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FocalPlaneXResolution64 Lib "AMPLIB64.DLL" Alias "ampGetExif_FocalPlaneXResolution" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FocalPlaneYResolution64 Lib "AMPLIB64.DLL" Alias "ampGetExif_FocalPlaneYResolution" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FocalPlaneResolutionUnit64 Lib "AMPLIB64.DLL" Alias "ampGetExif_FocalPlaneResolutionUnit" (ByVal obj As IntPtr) As Integer
    Public Declare Sub ampGetExif_SubjectLocation64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SubjectLocation" (ByVal obj As IntPtr, ByRef values As NUMBER_VALUES)
    Public Declare Function ampGetExif_ExposureIndex64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ExposureIndex" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_SensingMethod64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SensingMethod" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_FileSource64 Lib "AMPLIB64.DLL" Alias "ampGetExif_FileSource" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_SceneType64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SceneType" (ByVal obj As IntPtr) As Integer
    ''' <summary>
    ''' A Boolean return in a Declare is marshaled as a 4-byte Win32 BOOL, so any nonzero value from
    ''' the native side reads as True.
    ''' </summary>
    Public Declare Function ampGetExif_CustomRendered64 Lib "AMPLIB64.DLL" Alias "ampGetExif_CustomRendered" (ByVal obj As IntPtr) As Boolean
    Public Declare Function ampGetExif_ExposureMode64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ExposureMode" (ByVal obj As IntPtr) As Integer
    ''' <summary>
    ''' Same Boolean marshaling as CustomRendered: zero is False and every other value is True.
    ''' </summary>
    Public Declare Function ampGetExif_WhiteBalance64 Lib "AMPLIB64.DLL" Alias "ampGetExif_WhiteBalance" (ByVal obj As IntPtr) As Boolean
    Public Declare Function ampGetExif_DigitalZoomRatio64 Lib "AMPLIB64.DLL" Alias "ampGetExif_DigitalZoomRatio" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FocalLengthIn35mmFilm64 Lib "AMPLIB64.DLL" Alias "ampGetExif_FocalLengthIn35mmFilm" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_SceneCaptureType64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SceneCaptureType" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_GainControl64 Lib "AMPLIB64.DLL" Alias "ampGetExif_GainControl" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_Contrast64 Lib "AMPLIB64.DLL" Alias "ampGetExif_Contrast" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_Saturation64 Lib "AMPLIB64.DLL" Alias "ampGetExif_Saturation" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_Sharpness64 Lib "AMPLIB64.DLL" Alias "ampGetExif_Sharpness" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_SubjectDistanceRange64 Lib "AMPLIB64.DLL" Alias "ampGetExif_SubjectDistanceRange" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_ImageUniqueID64 Lib "AMPLIB64.DLL" Alias "ampGetExif_ImageUniqueID" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_CameraOwnerName64 Lib "AMPLIB64.DLL" Alias "ampGetExif_CameraOwnerName" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_BodySerialNumber64 Lib "AMPLIB64.DLL" Alias "ampGetExif_BodySerialNumber" (ByVal obj As IntPtr) As IntPtr
    ''' <summary>
    ''' Fills a DECIMAL_VALUES structure by reference, so the lens specification comes back as a set
    ''' of values rather than one return value.
    ''' </summary>
    Public Declare Sub ampGetExif_LensSpecification64 Lib "AMPLIB64.DLL" Alias "ampGetExif_LensSpecification" (ByVal obj As IntPtr, ByRef values As DECIMAL_VALUES)
    Public Declare Function ampGetExif_LensMake64 Lib "AMPLIB64.DLL" Alias "ampGetExif_LensMake" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_LensModel64 Lib "AMPLIB64.DLL" Alias "ampGetExif_LensModel" (ByVal obj As IntPtr) As IntPtr
    ''' <summary>
    ''' The last 64-bit EXIF text getter. As with the others, the pointer it returns is converted by
    ''' the caller, after checking for IntPtr.Zero.
    ''' </summary>
    Public Declare Function ampGetExif_LensSerialNumber64 Lib "AMPLIB64.DLL" Alias "ampGetExif_LensSerialNumber" (ByVal obj As IntPtr) As IntPtr

    ''' <summary>
    ''' The 32-bit EXIF set matches the 64-bit set getter for getter, with the same aliases and
    ''' signatures. A pointer from ampGetExif32 is passed only to getters ending in 32.
    ''' </summary>
    Public Declare Function ampGetExif32 Lib "AMPLIB.DLL" Alias "ampGetExif" (ByVal pWorkImage As IntPtr) As IntPtr
    Public Declare Function ampGetExif_Orientation32 Lib "AMPLIB.DLL" Alias "ampGetExif_Orientation" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_XResolution32 Lib "AMPLIB.DLL" Alias "ampGetExif_XResolution" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_YResolution32 Lib "AMPLIB.DLL" Alias "ampGetExif_YResolution" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_ResolutionUnit32 Lib "AMPLIB.DLL" Alias "ampGetExif_ResolutionUnit" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_DateTime32 Lib "AMPLIB.DLL" Alias "ampGetExif_DateTime" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_ImageDescription32 Lib "AMPLIB.DLL" Alias "ampGetExif_ImageDescription" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_Make32 Lib "AMPLIB.DLL" Alias "ampGetExif_Make" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_Model32 Lib "AMPLIB.DLL" Alias "ampGetExif_Model" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_Software32 Lib "AMPLIB.DLL" Alias "ampGetExif_Software" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_Artist32 Lib "AMPLIB.DLL" Alias "ampGetExif_Artist" (ByVal obj As IntPtr) As IntPtr
    Public Declare Sub ampGetExif_Copyright32 Lib "AMPLIB.DLL" Alias "ampGetExif_Copyright" (ByVal obj As IntPtr, ByRef values As STRING_VALUES)
    Public Declare Function ampGetExif_ExifVersion32 Lib "AMPLIB.DLL" Alias "ampGetExif_ExifVersion" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_FlashPixVersion32 Lib "AMPLIB.DLL" Alias "ampGetExif_FlashPixVersion" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_PixelXDimension32 Lib "AMPLIB.DLL" Alias "ampGetExif_PixelXDimension" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_PixelYDimension32 Lib "AMPLIB.DLL" Alias "ampGetExif_PixelYDimension" (ByVal obj As IntPtr) As Integer
    Public Declare Sub ampGetExif_ComponentsConfiguration32 Lib "AMPLIB.DLL" Alias "ampGetExif_ComponentsConfiguration" (ByVal obj As IntPtr, ByRef values As BYTE_VALUES)
    Public Declare Function ampGetExif_CompressedBitsPerPixel32 Lib "AMPLIB.DLL" Alias "ampGetExif_CompressedBitsPerPixel" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_RelatedSoundFile32 Lib "AMPLIB.DLL" Alias "ampGetExif_RelatedSoundFile" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_DateTimeOriginal32 Lib "AMPLIB.DLL" Alias "ampGetExif_DateTimeOriginal" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_DateTimeDigitized32 Lib "AMPLIB.DLL" Alias "ampGetExif_DateTimeDigitized" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_SubSecTime32 Lib "AMPLIB.DLL" Alias "ampGetExif_SubSecTime" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_SubSecTimeOriginal32 Lib "AMPLIB.DLL" Alias "ampGetExif_SubSecTimeOriginal" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_SubSecTimeDigitized32 Lib "AMPLIB.DLL" Alias "ampGetExif_SubSecTimeDigitized" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_ExposureTime32 Lib "AMPLIB.DLL" Alias "ampGetExif_ExposureTime" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FNumber32 Lib "AMPLIB.DLL" Alias "ampGetExif_FNumber" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_ExposureProgram32 Lib "AMPLIB.DLL" Alias "ampGetExif_ExposureProgram" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_SpectralSensitivity32 Lib "AMPLIB.DLL" Alias "ampGetExif_SpectralSensitivity" (ByVal obj As IntPtr) As IntPtr
    ''' <summary>
    ''' As in the 64-bit form, the result is split between the Integer return and the NUMBER_VALUES
    ''' structure passed by reference.
    ''' </summary>
    Public Declare Function ampGetExif_PhotographicSensitivity32 Lib "AMPLIB.DLL" Alias "ampGetExif_PhotographicSensitivity" (ByVal obj As IntPtr, ByRef values As NUMBER_VALUES) As Integer
    Public Declare Function ampGetExif_SensitivityType32 Lib "AMPLIB.DLL" Alias "ampGetExif_SensitivityType" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_StandardOutputSensitivity32 Lib "AMPLIB.DLL" Alias "ampGetExif_StandardOutputSensitivity" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_RecommendedExposureIndex32 Lib "AMPLIB.DLL" Alias "ampGetExif_RecommendedExposureIndex" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_ISOSpeed32 Lib "AMPLIB.DLL" Alias "ampGetExif_ISOSpeed" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_ISOSpeedLatitudeyyy32 Lib "AMPLIB.DLL" Alias "ampGetExif_ISOSpeedLatitudeyyy" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_ISOSpeedLatitudexxx32 Lib "AMPLIB.DLL" Alias "ampGetExif_ISOSpeedLatitudexxx" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_ShutterSpeedValue32 Lib "AMPLIB.DLL" Alias "ampGetExif_ShutterSpeedValue" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_ApertureValue32 Lib "AMPLIB.DLL" Alias "ampGetExif_ApertureValue" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_BrightnessValue32 Lib "AMPLIB.DLL" Alias "ampGetExif_BrightnessValue" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_ExposureBiasValue32 Lib "AMPLIB.DLL" Alias "ampGetExif_ExposureBiasValue" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_MaxApertureValue32 Lib "AMPLIB.DLL" Alias "ampGetExif_MaxApertureValue" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_SubjectDistance32 Lib "AMPLIB.DLL" Alias "ampGetExif_SubjectDistance" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_MeteringMode32 Lib "AMPLIB.DLL" Alias "ampGetExif_MeteringMode" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_LightSource32 Lib "AMPLIB.DLL" Alias "ampGetExif_LightSource" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_Flash32 Lib "AMPLIB.DLL" Alias "ampGetExif_Flash" (ByVal obj As IntPtr) As Integer
    Public Declare Sub ampGetExif_SubjectArea32 Lib "AMPLIB.DLL" Alias "ampGetExif_SubjectArea" (ByVal obj As IntPtr, ByRef values As NUMBER_VALUES)
    Public Declare Function ampGetExif_FocalLength32 Lib "AMPLIB.DLL" Alias "ampGetExif_FocalLength" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FlashEnergy32 Lib "AMPLIB.DLL" Alias "ampGetExif_FlashEnergy" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FocalPlaneXResolution32 Lib "AMPLIB.DLL" Alias "ampGetExif_FocalPlaneXResolution" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FocalPlaneYResolution32 Lib "AMPLIB.DLL" Alias "ampGetExif_FocalPlaneYResolution" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FocalPlaneResolutionUnit32 Lib "AMPLIB.DLL" Alias "ampGetExif_FocalPlaneResolutionUnit" (ByVal obj As IntPtr) As Integer
    Public Declare Sub ampGetExif_SubjectLocation32 Lib "AMPLIB.DLL" Alias "ampGetExif_SubjectLocation" (ByVal obj As IntPtr, ByRef values As NUMBER_VALUES)
    Public Declare Function ampGetExif_ExposureIndex32 Lib "AMPLIB.DLL" Alias "ampGetExif_ExposureIndex" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_SensingMethod32 Lib "AMPLIB.DLL" Alias "ampGetExif_SensingMethod" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_FileSource32 Lib "AMPLIB.DLL" Alias "ampGetExif_FileSource" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_SceneType32 Lib "AMPLIB.DLL" Alias "ampGetExif_SceneType" (ByVal obj As IntPtr) As Integer
    ''' <summary>
    ''' As in the 64-bit form, the Boolean return is marshaled as a 4-byte BOOL, so any nonzero
    ''' value reads as True.
    ''' </summary>
    Public Declare Function ampGetExif_CustomRendered32 Lib "AMPLIB.DLL" Alias "ampGetExif_CustomRendered" (ByVal obj As IntPtr) As Boolean
    Public Declare Function ampGetExif_ExposureMode32 Lib "AMPLIB.DLL" Alias "ampGetExif_ExposureMode" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_WhiteBalance32 Lib "AMPLIB.DLL" Alias "ampGetExif_WhiteBalance" (ByVal obj As IntPtr) As Boolean
    Public Declare Function ampGetExif_DigitalZoomRatio32 Lib "AMPLIB.DLL" Alias "ampGetExif_DigitalZoomRatio" (ByVal obj As IntPtr) As Double
    Public Declare Function ampGetExif_FocalLengthIn35mmFilm32 Lib "AMPLIB.DLL" Alias "ampGetExif_FocalLengthIn35mmFilm" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_SceneCaptureType32 Lib "AMPLIB.DLL" Alias "ampGetExif_SceneCaptureType" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_GainControl32 Lib "AMPLIB.DLL" Alias "ampGetExif_GainControl" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_Contrast32 Lib "AMPLIB.DLL" Alias "ampGetExif_Contrast" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_Saturation32 Lib "AMPLIB.DLL" Alias "ampGetExif_Saturation" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_Sharpness32 Lib "AMPLIB.DLL" Alias "ampGetExif_Sharpness" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_SubjectDistanceRange32 Lib "AMPLIB.DLL" Alias "ampGetExif_SubjectDistanceRange" (ByVal obj As IntPtr) As Integer
    Public Declare Function ampGetExif_ImageUniqueID32 Lib "AMPLIB.DLL" Alias "ampGetExif_ImageUniqueID" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_CameraOwnerName32 Lib "AMPLIB.DLL" Alias "ampGetExif_CameraOwnerName" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_BodySerialNumber32 Lib "AMPLIB.DLL" Alias "ampGetExif_BodySerialNumber" (ByVal obj As IntPtr) As IntPtr
    ''' <summary>
    ''' Fills DECIMAL_VALUES by reference, matching the 64-bit lens specification getter.
    ''' </summary>
    Public Declare Sub ampGetExif_LensSpecification32 Lib "AMPLIB.DLL" Alias "ampGetExif_LensSpecification" (ByVal obj As IntPtr, ByRef values As DECIMAL_VALUES)
    Public Declare Function ampGetExif_LensMake32 Lib "AMPLIB.DLL" Alias "ampGetExif_LensMake" (ByVal obj As IntPtr) As IntPtr
    Public Declare Function ampGetExif_LensModel32 Lib "AMPLIB.DLL" Alias "ampGetExif_LensModel" (ByVal obj As IntPtr) As IntPtr
    ''' <summary>
    ''' Returns a raw text pointer, like every 32-bit EXIF text getter. It is checked for
    ''' IntPtr.Zero and converted by the caller.
    ''' </summary>
    Public Declare Function ampGetExif_LensSerialNumber32 Lib "AMPLIB.DLL" Alias "ampGetExif_LensSerialNumber" (ByVal obj As IntPtr) As IntPtr

End Class
