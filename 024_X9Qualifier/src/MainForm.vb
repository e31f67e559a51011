' Declares the state, flag constants, control fields and native theme entry points that other
' parts of MainForm can use, and Option Strict Off allows implicit narrowing conversions and
' late-bound calls throughout this file. The TTP_ and AMP constants are single-bit masks meant to
' be combined with Or and tested with And. The UCD, ACT, CORRECT and ACTIVE_ANALYSIS groups are
' plain numbered choices where one value applies at a time. The Friend WithEvents control fields
' let handlers in other parts of the partial class attach through Handles clauses. The two uxtheme
' imports act directly on window handles to change how visual styles are applied.
Option Strict Off

Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ' Tabbed dialog setting constants to be passes to X9Test_ToolTipSet
    ' for an ANALYZER  (File Character Type, Byte Order and Variable Length Record)
    Private nGlobalCurrentItem As Integer
    ''' <summary>
    ''' These counters are private instance state visible to every part of the partial class, so
    ''' they keep their values between calls until something assigns them again.
    ''' </summary>
    Private nGlobalTotalItems As Integer
    ''' <summary>
    ''' A Double keeps fractional values such as 33.33, which an Integer field would round away on
    ''' assignment under Option Strict Off.
    ''' </summary>
    Private dblPercentComplete As Double
    ''' <summary>
    ''' String companions to the numeric fields; with Option Strict Off an Integer can be assigned
    ''' here directly and converts implicitly, so 42 becomes "42".
    ''' </summary>
    Private szTotalItems As String
    Private szCurrentItem As String
    Private szFinal As String
    Private szPercent As String
    ''' <summary>
    ''' Each TTP_ value is a distinct power of two, so several tests pack into one Integer:
    ''' TTP_COMPRESSION Or TTP_DIMENSION gives &amp;H5, and (mask And TTP_DIMENSION) &lt;&gt; 0
    ''' checks just one of them.
    ''' </summary>
    Public Const TTP_COMPRESSION As Integer = &H1
    Public Const TTP_RESOLUTION As Integer = &H2
    Public Const TTP_DIMENSION As Integer = &H4
    Public Const TTP_IMAGEMISSING As Integer = &H8
    Public Const TTP_X937FORMAT As Integer = &H10
    Public Const TTP_DATATYPE As Integer = &H20
    Public Const TTP_MISSMATCH As Integer = &H40
    Public Const TTP_SUBFILE As Integer = &H80
    Public Const TTP_COMPRESSIONG4 As Integer = &H100
    Public Const TTP_MULTISTRIP As Integer = &H200
    Public Const TTP_RESOLUTION200 As Integer = &H400
    Public Const TTP_FILL As Integer = &H800
    Public Const TTP_ENDIAN As Integer = &H1000
    ''' <summary>
    ''' &amp;H2000 is skipped between TTP_ENDIAN and TTP_BW, so no TTP_ test in this list uses that
    ''' bit.
    ''' </summary>
    Public Const TTP_BW As Integer = &H4000
    ''' <summary>
    ''' Hex literals without a type suffix are Integer in Visual Basic, so &amp;H8000 is the
    ''' positive value 32768 here, not a negative Short.
    ''' </summary>
    Public Const TTP_TAGSMISSING As Integer = &H8000
    Public Const TTP_ORIENTATION As Integer = &H10000
    Public Const TTP_COMPRESSEDSIZE As Integer = &H20000
    Public Const TTP_TIFFOPTIONS As Integer = &H40000
    Public Const TTP_NOTTIFF As Integer = &H80000
    Public Const TTP_NOTEOFB As Integer = &H100000
    Public Const TTP_PHOTOINTERP As Integer = &H200000
    Public Const TTP_DECOMPRESSION As Integer = &H400000
    Public Const TTP_DECOMPSUCCESS As Integer = &H800000
    Public Const TTP_MICRMISMATCH As Integer = &H1000000
    Public Const TTP_PRINTREADYTEST As Integer = &H2000000
    Public Const TTP_EXCHANGENOTBALANCED As Integer = &H4000000
    Public Const TTP_DARKNESS As Integer = &H8000000
    Public Const TTP_FILETYPE As Integer = &H10000000
    ''' <summary>
    ''' &amp;H20000000 is bit 29, and no higher bit is assigned in this list, so a mask built only
    ''' from these constants never sets the sign bit of the 32-bit Integer.
    ''' </summary>
    Public Const TTP_PRIVATETAGS As Integer = &H20000000

    ''' <summary>
    ''' The three IQA masks reuse &amp;H100, &amp;H200 and &amp;H400, the same bits as
    ''' TTP_COMPRESSIONG4, TTP_MULTISTRIP and TTP_RESOLUTION200, so one Integer holding both groups
    ''' could not tell them apart; they stay distinct only in a separate mask.
    ''' </summary>
    Public Const TTP_IQAIMAGESKEW As Integer = &H100
    Public Const TTP_IQASPOTNOISE As Integer = &H200
    Public Const TTP_IQATURNEDCORNERS As Integer = &H400

    ''' <summary>
    ''' These option bits also double each time, so any subset has a unique value: low speed
    ''' together with MICR match is 1 Or 16 = 17.
    ''' </summary>
    Public Const AMPLOWSPEEDENABLE As Integer = 1
    Public Const AMPTESTREPORTCORRECTENABLE As Integer = 2
    Public Const AMPIQATESTREPORTENABLE As Integer = 4
    Public Const AMPIQATESTREPORTCORRECTENABLE As Integer = 8
    Public Const AMPMICRMATCHENABLE As Integer = 16

    ''' <summary>
    ''' Unlike the bit masks above, these identifiers run consecutively from 1 to 11, so they select
    ''' a single format and cannot be combined; 3 Or 4 gives 7, which is another entry's value.
    ''' </summary>
    Public Const UCD187 As Integer = 1
    Public Const UCDFRB As Integer = 2
    Public Const UCDViewPointe As Integer = 3
    Public Const UCDEndpoint As Integer = 4
    Public Const UCDSVPCO As Integer = 5
    Public Const DSTU_X937_2003 As Integer = 6
    Public Const Wachovia_DSTU_X937with61 As Integer = 7
    Public Const Wachovia_DSTU_X937without61 As Integer = 8
    Public Const X9_100_180_2006 As Integer = 9
    Public Const Canadian_X9_100_180_2006 As Integer = 10
    Public Const Wells_Fargo_936 As Integer = 11


    ''' <summary>
    ''' One action code applies at a time, and 0 is reserved for no action, so an Integer that was
    ''' never assigned reads as ACT_NONE.
    ''' </summary>
    Public Const ACT_NONE As Integer = 0
    Public Const ACT_QUALIFY As Integer = 1
    Public Const ACT_CORRECT As Integer = 2
    Public Const ACT_CONVERT As Integer = 3
    Public Const ACT_ANALYSIS As Integer = 4
    Public Const ACT_CORRECTMICR As Integer = 5

    ''' <summary>
    ''' The correction scope follows the same pattern: 0 is the default of an unassigned Integer and
    ''' means no correction.
    ''' </summary>
    Public Const CORRECT_NONE As Integer = 0
    Public Const CORRECT_SUBSET As Integer = 1
    Public Const CORRECT_ALL As Integer = 2
    Public Const CORRECT_MICR As Integer = 3

    Public Const ACTIVE_ANALYSIS_SOURCE As Integer = 1  ' can be set to 1 = (SOURCE) or 2 = (DEST)
    Public Const ACTIVE_ANALYSIS_DEST As Integer = 2

    ' Below is an assignment of various bits for licensing. Currently, we are only looking at the LSB of of 5 to determine
    ' Speed options on transfer.

    ' Dialog initializations for FILE I/O


    'Dialog initializations for presets

    ' Dialogs to support TIFF CORRECT


    'Dialog initializations for RESULTS

    Friend WithEvents B_OpDecompression As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' WithEvents makes Visual Basic detach and reattach any Handles-clause handlers whenever one
    ''' of these fields is assigned a new control instance, so replacing a control keeps its events
    ''' wired.
    ''' </summary>
    Friend WithEvents B_RepairImages As System.Windows.Forms.CheckBox
    Friend WithEvents T_MaxImageSize As System.Windows.Forms.TextBox
    Friend WithEvents T_RepairThresh As System.Windows.Forms.TextBox
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents B_OpMICRMismatch As System.Windows.Forms.CheckBox
    Friend WithEvents MenuPresetMICRMatch As System.Windows.Forms.MenuItem
    Friend WithEvents MenuPresetIQA As System.Windows.Forms.MenuItem
    Friend WithEvents B_OpImageDarkness As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' TextBox values arrive as strings; under Option Strict Off they convert to numbers implicitly
    ''' when used in arithmetic or comparisons, and non-numeric text throws InvalidCastException at
    ''' that point.
    ''' </summary>
    Friend WithEvents ImageDarkness As System.Windows.Forms.GroupBox
    Friend WithEvents T_DarkMaxBack As System.Windows.Forms.TextBox
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents T_DarkMinBack As System.Windows.Forms.TextBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents T_DarkMaxFront As System.Windows.Forms.TextBox
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents T_DarkMinFront As System.Windows.Forms.TextBox
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents MenuVAnalysis As System.Windows.Forms.MenuItem
    Friend WithEvents MenuViewAnalysis As System.Windows.Forms.MenuItem
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents B_OpBalance As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents B_OpType As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents B_OpPrintReady As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpSubFile As System.Windows.Forms.CheckBox
    Friend WithEvents B_OPTIFFOptions As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpMissingTags As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpEndianDir As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpRes200dpi As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpBW As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpDataMismatch As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpWrongDataType As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpNotTIFF As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpMissingImage As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpValidEOFB As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpX937Format As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpResolution As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpCompG4 As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents B_OpPhotoInterp As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpOrientation As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpMultipleStrips As System.Windows.Forms.CheckBox
    Friend WithEvents B_OpFillOrder As System.Windows.Forms.CheckBox
    Friend WithEvents TabMICR As System.Windows.Forms.TabPage
    ''' <summary>
    ''' The confidence minimums are edited as text, but T_MMCMinAmount and T_MMCMinOnUs are declared
    ''' as Labels despite their T_ prefix, so they display text rather than accept input.
    ''' </summary>
    Friend WithEvents MICRMatchConf As System.Windows.Forms.GroupBox
    Friend WithEvents T_ConfMinAmount As System.Windows.Forms.TextBox
    Friend WithEvents T_ConfMinOnUs As System.Windows.Forms.TextBox
    Friend WithEvents T_ConfMinRoute As System.Windows.Forms.TextBox
    Friend WithEvents T_ConfMinAuxOnUs As System.Windows.Forms.TextBox
    Friend WithEvents T_MMCMinAmount As System.Windows.Forms.Label
    Friend WithEvents T_MMCMinOnUs As System.Windows.Forms.Label
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents Label40 As System.Windows.Forms.Label
    ''' <summary>
    ''' WinForms makes radio buttons that share a parent container mutually exclusive, so if each
    ''' set is parented to its own GroupBox, one FCT_ choice and one FBO_ choice can stay checked
    ''' together.
    ''' </summary>
    Friend WithEvents FileCharacterType As System.Windows.Forms.GroupBox
    Friend WithEvents FileByteOrder As System.Windows.Forms.GroupBox
    Friend WithEvents FCT_EBCDIC As System.Windows.Forms.RadioButton
    Friend WithEvents FCT_ASCII As System.Windows.Forms.RadioButton
    Friend WithEvents FCT_Unspecified As System.Windows.Forms.RadioButton
    Friend WithEvents FBO_Motorola As System.Windows.Forms.RadioButton
    Friend WithEvents FBO_Intel As System.Windows.Forms.RadioButton
    Friend WithEvents FBO_Unspecified As System.Windows.Forms.RadioButton
    Friend WithEvents MenuPresetBalance As System.Windows.Forms.MenuItem
    Friend WithEvents MenuAbortOp As System.Windows.Forms.MenuItem

    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents MenuViewICLFormat As System.Windows.Forms.MenuItem
    Friend WithEvents MenuClearDebugLog As System.Windows.Forms.MenuItem
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents CorrectorGoBadChar As System.Windows.Forms.Button
    ''' <summary>
    ''' Source and destination each get their own version box, so the two values can be set and read
    ''' independently.
    ''' </summary>
    Friend WithEvents T_DestRec68Version As System.Windows.Forms.TextBox
    Friend WithEvents T_SourceRec68Version As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents MenuPresetBadCharacters As System.Windows.Forms.MenuItem
    Friend WithEvents B_OpBadChars As System.Windows.Forms.CheckBox
    Friend WithEvents MenuPresetOriginallyPaper As System.Windows.Forms.MenuItem
    Friend WithEvents T_MinRCCThreshold As System.Windows.Forms.TextBox
    Friend WithEvents Label97 As System.Windows.Forms.Label
    Friend WithEvents TabCorrectMICR As System.Windows.Forms.TabPage
    Friend WithEvents Label102 As System.Windows.Forms.Label
    Friend WithEvents DestinationCorrectMicrFile As System.Windows.Forms.Button
    Friend WithEvents T_CorrectMicrDest As System.Windows.Forms.TextBox
    Friend WithEvents Label104 As System.Windows.Forms.Label
    Friend WithEvents CorrectorMicrGo As System.Windows.Forms.Button
    ''' <summary>
    ''' A ComboBox lets the file name be typed freely or picked from its item list, and its Text
    ''' property holds whatever is currently shown.
    ''' </summary>
    Friend WithEvents T_Filename As System.Windows.Forms.ComboBox
    Friend WithEvents MenuDiagnostics As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemLicAgreement As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItemDistLicense As System.Windows.Forms.MenuItem
    Friend WithEvents PictureBoxLogo As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents MenuMMArchive As System.Windows.Forms.MenuItem


    ''' <summary>
    ''' Container for non-control components in the usual designer style; like any reference field
    ''' it is Nothing until something assigns it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents T_DestinationFile As System.Windows.Forms.TextBox
    Friend WithEvents TabCorrectorSetup As System.Windows.Forms.TabPage
    Friend WithEvents TabQuality As System.Windows.Forms.TabPage
    Friend WithEvents ImageCompSize As System.Windows.Forms.GroupBox
    Friend WithEvents T_CompMaxBackSize As System.Windows.Forms.TextBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents T_CompMinBackSize As System.Windows.Forms.TextBox
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents T_CompMaxFrontSize As System.Windows.Forms.TextBox
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents T_CompMinFrontSize As System.Windows.Forms.TextBox
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents TabTIFF As System.Windows.Forms.TabPage
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    ''' <summary>
    ''' MainMenu and MenuItem are the older WinForms menu classes, and clicks arrive as
    ''' MenuItem.Click events on these WithEvents fields.
    ''' </summary>
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuFile As System.Windows.Forms.MenuItem
    Friend WithEvents MenuQPresets As System.Windows.Forms.MenuItem
    Friend WithEvents MenuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem15 As System.Windows.Forms.MenuItem
    Friend WithEvents AboutDialog As System.Windows.Forms.MenuItem
    Friend WithEvents MenuSourceFile As System.Windows.Forms.MenuItem
    Friend WithEvents MenuDestFile As System.Windows.Forms.MenuItem
    Friend WithEvents MenuWorkingDir As System.Windows.Forms.MenuItem
    Friend WithEvents MenuResultsDir As System.Windows.Forms.MenuItem
    Friend WithEvents MenuPresetFRB As System.Windows.Forms.MenuItem
    Friend WithEvents MenuPresetCustom As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The button and the status box are separate controls, so a handler can write progress text
    ''' while the button stays on the form.
    ''' </summary>
    Friend WithEvents QualifierGo As System.Windows.Forms.Button
    Friend WithEvents T_QualifierStatus As System.Windows.Forms.TextBox
    Friend WithEvents MenuVDetails As System.Windows.Forms.MenuItem
    Friend WithEvents MenuViewSummary As System.Windows.Forms.MenuItem
    Friend WithEvents MenuViewReport As System.Windows.Forms.MenuItem
    Friend WithEvents MenuViewSuspects As System.Windows.Forms.MenuItem
    Friend WithEvents MenuViewLog As System.Windows.Forms.MenuItem
    Friend WithEvents MenuViewSource As System.Windows.Forms.MenuItem
    Friend WithEvents MenuViewDest As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem11 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuViewPickList As System.Windows.Forms.MenuItem
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents MenuPresetMajorBank As System.Windows.Forms.MenuItem
    Friend WithEvents MenuPresetPrintCompatible As System.Windows.Forms.MenuItem
    Friend WithEvents SourceFile As System.Windows.Forms.Button
    Friend WithEvents DestinationCorrectFile As System.Windows.Forms.Button
    Friend WithEvents T_CorrectorDest As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TabOutput As System.Windows.Forms.TabPage
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents B_ConvertImages As System.Windows.Forms.CheckBox
    Friend WithEvents T_DestRec61Version As System.Windows.Forms.TextBox

    ''' <summary>
    ''' The library name omits .dll, which the loader appends. The empty Sub body never runs because
    ''' DllImport routes every call to the native export, and SetLastError lets
    ''' Marshal.GetLastWin32Error read the failure code right after the call.
    ''' </summary>
    <DllImport("uxtheme", EntryPoint:="SetThemeAppProperties", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Sub SetThemeAppProperties(ByVal props As MainForm.ThemeAppProperties)
    End Sub

    ''' <summary>
    ''' ExactSpelling stops the runtime from looking for an A- or W-suffixed export, and
    ''' CharSet.Unicode marshals both strings as UTF-16 for the native function. The Integer result
    ''' is an HRESULT where 0 means success.
    ''' </summary>
    <DllImport("uxtheme.dll", EntryPoint:="SetWindowTheme", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Public Shared Function SetWindowTheme(ByVal hWnd As IntPtr, ByVal pszSubAppName As String, ByVal pszSubIdList As String) As Integer
    End Function

End Class
