Imports System.IO
Imports System.Windows.Forms
Imports System.Data
Imports System.Runtime.InteropServices

Imports MelsaRia
Imports MelsaRia.Tools
Imports MelsaRia.X9Lib
''' <summary>
''' Runs one command-line function against the library object and ends the process with a result
''' code. With no function it hands over to the desktop interface instead.
''' </summary>
Class CommandLineMode
    ''' <summary>
    ''' The library object that every setting and every function call goes through.
    ''' F_RunCommandLineMode sets its properties one after another, and a property assigned later
    ''' replaces an earlier value. MaxImageSize, DepositSlipAsPCSize, EnableIRDMicrMatch and
    ''' DestinationFile are each written more than once, so the last assignment before the Select
    ''' Case is the one the chosen function sees.
    ''' </summary>
    Dim x9qobj As IX9qLib
    ''' <summary>
    ''' Shared global state. logMessage writes every log line. g_ax9workingDir receives the -r or -w
    ''' folder. g_AlternateINI mirrors the -i value. g_GUIMode is set to 1 to signal the hand-over
    ''' to the desktop interface. A positive g_defaultSettings makes any named function exit with
    ''' 5000.
    ''' </summary>
    Dim VBG As vbax9globals
    ''' <summary>
    ''' Settings store. Its s_AlternateINI is assigned during argument parsing, before
    ''' F_LoadSettings runs. F_TransferIniSettingsToCLM then reads its s_ members into the cl_
    ''' fields, so the load must succeed first. On the GUI path its s_WorkingDirectory receives the
    ''' -w folder.
    ''' </summary>
    Dim FIO As VBAX9FileIO
    ''' <summary>
    ''' Each test constant is a single bit, so options combine by adding them. There is no constant
    ''' for 8192. Example: TTP_NOTEOFB plus TTP_COMPRESSIONG4 gives 1048576 + 256 = 1048832.
    ''' </summary>
    Public Const TTP_COMPRESSION As Integer = 1
    ''' <summary>
    ''' Flags combine by addition. For example, TTP_RESOLUTION plus TTP_DIMENSION plus
    ''' TTP_COMPRESSEDSIZE gives 2 + 4 + 131072 = 131078, and each test can be checked with And, as
    ''' the 152 and 161 branches do.
    ''' </summary>
    Public Const TTP_RESOLUTION As Integer = 2
    Public Const TTP_DIMENSION As Integer = 4
    Public Const TTP_IMAGEMISSING As Integer = 8
    Public Const TTP_X937FORMAT As Integer = 16
    Public Const TTP_DATATYPE As Integer = 32
    Public Const TTP_MISSMATCH As Integer = 64
    Public Const TTP_SUBFILE As Integer = 128
    Public Const TTP_COMPRESSIONG4 As Integer = 256
    Public Const TTP_MULTISTRIP As Integer = 512
    Public Const TTP_RESOLUTION200 As Integer = 1024
    Public Const TTP_FILL As Integer = 2048
    Public Const TTP_ENDIAN As Integer = 4096
    Public Const TTP_BW As Integer = 16384
    Public Const TTP_TAGSMISSING As Integer = 32768
    Public Const TTP_ORIENTATION As Integer = 65536
    Public Const TTP_COMPRESSEDSIZE As Integer = 131072
    Public Const TTP_TIFFOPTIONS As Integer = 262144
    Public Const TTP_NOTTIFF As Integer = 524288
    Public Const TTP_NOTEOFB As Integer = 1048576
    Public Const TTP_PHOTOINTERP As Integer = 2097152
    Public Const TTP_DECOMPRESSION As Integer = 4194304
    Public Const TTP_DECOMPSUCCESS As Integer = 8388608
    Public Const TTP_MICRMISMATCH As Integer = 16777216
    Public Const TTP_PRINTREADYTEST As Integer = 33554432
    Public Const TTP_EXCHANGENOTBALANCED As Integer = 67108864
    Public Const TTP_DARKNESS As Integer = 134217728
    Public Const TTP_FILETYPE As Integer = 268435456
    ''' <summary>
    ''' The highest flag is 536870912, which is 2^29. Even with every flag added once, the total
    ''' stays below 2^30, so the additions into testoptions cannot overflow Integer.
    ''' </summary>
    Public Const TTP_PRIVATETAGS As Integer = 536870912
    ''' <summary>
    ''' The IQA values reuse the numbers of TTP_COMPRESSIONG4, TTP_MULTISTRIP and TTP_RESOLUTION200.
    ''' They go only into IQAoptions, a mask separate from testoptions.
    ''' </summary>
    Public Const TTP_IQAIMAGESKEW As Integer = 256
    ''' <summary>
    ''' IQAoptions is passed only to TestExchangeReadyEx. CorrectMICR resets it to 0, so these bits
    ''' reach the library only through TestFile.
    ''' </summary>
    Public Const TTP_IQASPOTNOISE As Integer = 512
    Public Const TTP_IQATURNEDCORNERS As Integer = 1024

    ''' <summary>
    ''' Filled from the settings working directory, not from a source setting. When -w is absent it
    ''' becomes the working folder, and on the GUI path it is replaced by the -w folder.
    ''' </summary>
    Public cl_T_SourceDir As String
    ''' <summary>
    ''' The results folder from the settings. F_RunCommandLineMode declares a local with the same
    ''' name, so there the field is reachable only as Me.cl_T_ResultsDir.
    ''' </summary>
    Public cl_T_ResultsDir As String
    ''' <summary>
    ''' The settings file name. It is used as the source file when no bare file argument is given,
    ''' and the pick, report, analysis and log names are built from it in that case.
    ''' </summary>
    Public cl_T_FileName As String
    Public cl_T_AuxFileName As String
    ''' <summary>
    ''' The settings destination. It is used only when -d is present and no third bare argument gave
    ''' a destination.
    ''' </summary>
    Public cl_T_DestinationFileName As String
    Public cl_T_DestinationConvertToUCD As String
    Public cl_T_SourceConvertToUCD As String
    Public cl_T_ReportFileName As String
    Public cl_T_PickFileName As String
    Public cl_T_AnalysisFileName As String


    ''' <summary>
    ''' Compared exactly with "Intel". Any other text, including "intel" and empty, gives tag byte
    ''' order 2.
    ''' </summary>
    Public cl_C_ByteOrder As String
    Public cl_C_OpTypeByteOrder As String
    Public cl_C_TIFFByteOrder As String
    ''' <summary>
    ''' Turned into 1 or 0 and passed only to ConvertFrom937Ex by CorrectFile.
    ''' </summary>
    Public cl_B_ConvertImages As Boolean
    Public cl_T_CashLetter As String
    Public cl_T_Bundle As String
    Public cl_T_Item As String
    Public cl_T_Field As String
    Public cl_T_Occurrence As String
    ''' <summary>
    ''' Passed unchanged to ConvertFrom937Ex by CorrectFile. No code in this class assigns it.
    ''' </summary>
    Public cl_T_SetInputData As String
    Public cl_T_ReturnCodeData As String
    Public cl_T_DestinationRouting As String
    Public cl_T_CreatorRouting As String
    Public cl_T_CreatorDate As String
    Public cl_T_FileSetIndex As String
    Public cl_T_Sequence As String
    Public cl_T_nUp As String
    ''' <summary>
    ''' Only the exact text "False" turns federal format off, so "false", "No" and an empty setting
    ''' all leave it on.
    ''' </summary>
    Public cl_C_FederalFormat As String
    Public cl_C_Encoding As String
    Public cl_C_OpTypeEncoding As String
    Public cl_T_Record As String
    ''' <summary>
    ''' The four record version strings are parsed with Integer.Parse. Text that is not a number, or
    ''' a number too large for Int32, gives version 1.
    ''' </summary>
    Public cl_T_SourceRec61Version As String
    Public cl_T_DestRec61Version As String
    Public cl_T_SourceRec68Version As String
    Public cl_T_DestRec68Version As String
    Public cl_T_AccountNumber As String
    Public cl_T_CashLetterID As String
    Public cl_B_ConvertNonABAtoCredit As Boolean
    Public cl_T_Cores As String
    Public cl_B_RepairImages As Boolean
    Public cl_B_TIFFCorrectRepairImages As Boolean
    Public cl_B_TIFFCorrectSingleFile As Boolean
    ''' <summary>
    ''' Read twice. The first read falls back to 130000, and the later read falls back to 140000 and
    ''' is the value the library keeps.
    ''' </summary>
    Public cl_T_RepairMaxImageSize As String
    Public cl_T_RepairThreshold As String
    Public cl_T_BundleLimit As String
    Public cl_T_DimMinWidth As String
    Public cl_T_DimMaxWidth As String
    Public cl_T_DimMinHeight As String
    Public cl_T_DimMaxHeight As String
    Public cl_T_PCDimMinWidth As String
    Public cl_T_PCDimMaxWidth As String
    Public cl_T_PCDimMinHeight As String
    Public cl_T_PCDimMaxHeight As String
    Public cl_T_DimMaxHeightDelta As String
    Public cl_T_DimMaxWidthDelta As String
    Public cl_T_CompMinFrontSize As String
    Public cl_T_CompMaxFrontSize As String
    Public cl_T_CompMinBackSize As String
    Public cl_T_CompMaxBackSize As String
    Public cl_T_DarkMinFront As String
    Public cl_T_DarkMaxFront As String
    Public cl_T_DarkMinBack As String
    Public cl_T_DarkMaxBack As String
    Public cl_T_ConfMinAuxOnUs As String
    Public cl_T_ConfMinRoute As String
    Public cl_T_ConfMinOnUs As String
    Public cl_T_ConfMinAmount As String
    ''' <summary>
    ''' Besides setting MinMicrConfidence, a value of exactly 0 together with an RCC threshold above
    ''' 50 switches off IRD MICR matching.
    ''' </summary>
    Public cl_T_MinMicrConfidence As String
    Public cl_T_MinRCCThreshold As String
    ''' <summary>
    ''' Any nonzero number sets DepositSlipAsPCSize to True. The Yes/No field
    ''' cl_B_DepositSlipAsPCSize then overwrites that value before any function runs.
    ''' </summary>
    Public cl_T_nDepositSlipAsPCSize As String


    Public cl_T_FrontSkew As String = ""
    Public cl_T_BackSkew As String = ""
    Public cl_T_FTCUpperLeft As String = ""
    Public cl_T_FTCLowerLeft As String = ""
    Public cl_T_FTCUpperRight As String = ""
    Public cl_T_FTCLowerRight As String = ""

    Public cl_T_BTCUpperLeft As String = ""
    Public cl_T_BTCLowerLeft As String = ""
    Public cl_T_BTCUpperRight As String = ""
    Public cl_T_BTCLowerRight As String = ""

    Public cl_T_FrontSpotWidth As String = ""
    Public cl_T_FrontSpotHeight As String = ""
    Public cl_T_FrontSpotDensity As String = ""
    Public cl_T_BackSpotWidth As String = ""
    Public cl_T_BackSpotHeight As String = ""
    Public cl_T_BackSpotDensity As String = ""

    ''' <summary>
    ''' These three defaults are replaced by F_TransferIniSettingsToCLM, which sets each to True
    ''' only for the exact text "Yes".
    ''' </summary>
    Public cl_B_DepositSlipAsPCSize As Boolean = False
    Public cl_B_TestAllItems As Boolean = False
    Public cl_B_TestMicrUpsideDown As Boolean = False

    ''' <summary>
    ''' Each cl_B_Op flag adds one TTP bit to testoptions or IQAoptions, except
    ''' cl_B_OpIRDMicrMismatch. That one sets the EnableIRDMicrMatch property directly, and the RCC
    ''' threshold check can clear it again later.
    ''' </summary>
    Public cl_B_OpValidEOFB As Boolean
    Public cl_B_OpCompG4 As Boolean
    Public cl_B_OpCompSize As Boolean
    Public cl_B_OpDimensions As Boolean
    Public cl_B_OpDecompression As Boolean
    Public cl_B_OpDarkness As Boolean
    Public cl_B_OpSpotNoise As Boolean
    Public cl_B_OpImageSkew As Boolean
    Public cl_B_OpCorners As Boolean
    Public cl_B_OpMICRMismatch As Boolean
    Public cl_B_OpIRDMicrMismatch As Boolean
    Public cl_B_OpResolution As Boolean
    Public cl_B_OpBW As Boolean
    Public cl_B_OpMissingImage As Boolean
    Public cl_B_OpNotTIFF As Boolean
    Public cl_B_OpWrongDataType As Boolean
    Public cl_B_OpDataMismatch As Boolean
    Public cl_B_OpOrientation As Boolean
    Public cl_B_OpMultipleStrips As Boolean
    Public cl_B_OpX937Format As Boolean
    Public cl_B_OpRes200dpi As Boolean
    Public cl_B_OpFillOrder As Boolean
    Public cl_B_OpPhotoInterp As Boolean
    Public cl_B_OpEndianDir As Boolean
    Public cl_B_OpMissingTags As Boolean
    Public cl_B_OPTIFFOptions As Boolean
    Public cl_B_OpSubFile As Boolean
    Public cl_B_OpPrivateTags As Boolean
    Public cl_B_OpPrintReady As Boolean
    Public cl_B_OpBalance As Boolean
    Public cl_B_OpType As Boolean
    Public cl_B_OpBadChars As Boolean

    Public cl_T_TIFFCorrectorSource As String = ""
    Public cl_T_TIFFCorrectorDest As String = ""

    Public cl_C_AnalyzerICLFormat As String = ""

    Public cl_CB_OpenAnalysis As Boolean

    ''' <summary>
    ''' Stores the library, globals and settings objects. The ByRef parameters are only read.
    ''' </summary>
    Sub New(ByRef x9qObject As MelsaRia.X9Lib.IX9qLib, ByRef ax9globals As vbax9globals, ByRef vbax9fileIO As VBAX9FileIO)
        ' Only the references are stored. Nothing is loaded or configured until
        ' F_RunCommandLineMode runs.
        x9qobj = x9qObject
        VBG = ax9globals
        FIO = vbax9fileIO
    End Sub
    ''' <summary>
    ''' Reads arguments, loads settings, configures x9qobj, runs the function named by the first
    ''' bare argument, copies its log to the results folder and exits. Once the Try block is
    ''' entered, every path ends in Environment.Exit except the hand-over to the desktop interface.
    ''' </summary>
    Sub F_RunCommandLineMode()
        ' Element 0 is the program path, so parsing starts at index 1. For example,
        ' "X9Qualifier.exe TestFile C:\in\day1.x9 -r C:\out" has four elements.
        Dim param As Array = System.Environment.GetCommandLineArgs()
        Dim T_Response As String = ""
        Dim cl_T_CommandLineFunction As String = ""
        Dim cl_T_CommandLineFile As String = ""
        Dim cl_T_AuxFile As String = ""
        Dim cl_T_DestinationFile As String = ""
        Dim cl_T_ResultsDir As String = ""
        Dim cl_T_WorkingDir As String = ""
        Dim cl_T_PickFile As String = ""
        Dim cl_T_ReportFile As String = ""
        Dim cl_T_AnalysisFile As String = ""
        Dim cl_T_FirstArgument As String = If(param.Length > 1, CStr(param.GetValue(1)), "")

        Dim cl_T_Extract_Path As String = ""

        Dim cl_D_DimMinWidth As Double
        Dim cl_D_DimMaxWidth As Double
        Dim cl_D_DimMinHeight As Double
        Dim cl_D_DimMaxHeight As Double
        Dim cl_D_PCDimMinWidth As Double
        Dim cl_D_PCDimMaxWidth As Double
        Dim cl_D_PCDimMinHeight As Double
        Dim cl_D_PCDimMaxHeight As Double
        Dim cl_D_DimMaxHeightDelta As Double
        Dim cl_D_DimMaxWidthDelta As Double
        Dim cl_I_DepositSlipAsPCSize As Integer
        Dim cl_I_CompMinFrontSize As Integer
        Dim cl_I_CompMaxFrontSize As Integer
        Dim cl_I_CompMinBackSize As Integer
        Dim cl_I_CompMaxBackSize As Integer

        Dim cl_D_MinFront As Double
        Dim cl_D_MaxFront As Double
        Dim cl_D_MinBack As Double
        Dim cl_D_MaxBack As Double
        Dim cl_D_MinAuxOnUs As Double
        Dim cl_D_MinRoute As Double
        Dim cl_D_MinOnUs As Double
        Dim cl_D_MinAmount As Double
        Dim cl_D_MinMicrConfidence As Double
        Dim cl_D_MinRCCThreshold As Double

        Dim cld_FrontSkew As Double
        Dim cld_BackSkew As Double
        Dim cld_UpperLeft As Double
        Dim cld_LowerLeft As Double
        Dim cld_UpperRight As Double
        Dim cld_LowerRight As Double

        Dim cld_BTCUpperLeft As Double
        Dim cld_BTCLowerLeft As Double
        Dim cld_BTCUpperRight As Double
        Dim cld_BTCLowerRight As Double

        Dim FrontSpotWidth As Integer
        Dim FrontSpotHeight As Integer
        Dim FrontSpotDensity As Integer
        Dim BackSpotWidth As Integer
        Dim BackSpotHeight As Integer
        Dim BackSpotDensity As Integer

        ' Never changed, so both TestExchangeReadyEx calls receive a tolerance mask of 0.
        Dim TestToleranceMask As Integer = 0
        Dim testoptions As Integer = 0
        Dim IQAoptions As Integer = 0

        ' Once any of these becomes True, bare-argument collection ends. SetWork and SetRes also
        ' decide whether the working and results folders come from the command line or from the
        ' settings.
        Dim SetIni As Boolean = False
        Dim SetWork As Boolean = False
        Dim SetRes As Boolean = False
        Dim SetDefaultDest As Boolean = False

        Dim errorcode As Integer = 0
        Dim message As String
        Dim iarg As Integer
        Dim item As String

        ' Read after TestExchangeReadyEx as the problem count. It picks which TestFile and
        ' CorrectMICR branch runs and is appended to the report text. Functions that never call
        ' TestExchangeReadyEx append it as 0.
        Dim datadirfiledelete As Integer = 0

        Try

            ' Switches are recognised by their second character only, so "-input" acts as "-i".
            ' "-i", "-w" and "-r" read the next argument as their value, but the loop does not
            ' skip it. That value is then visited as an ordinary item and dropped by the
            ' bare-argument check.
            For iarg = 1 To param.GetLength(0) - 1
                ' An empty argument has no first character, so item.Chars(0) throws. A lone "-"
                ' fails the same way at Chars(1). Either case goes to the outer handler, is logged
                ' as an internal error and exits with 5000.
                item = CStr(param.GetValue(iarg))
                ' Trace for "TestFile C:\in\day1.x9 -r C:\out": TestFile becomes the function and
                ' C:\in\day1.x9 the source file. -r sets the results folder, and C:\out is then
                ' visited as a bare item and dropped because SetRes is True.
                If item.Chars(0) = "-" Then
                    If CStr(item.Chars(1)) = "i" Then
                        ' A value switch at the end with nothing after it is ignored entirely.
                        If iarg + 1 <= param.GetLength(0) - 1 Then
                            ' The -i value goes to both the settings object and the globals before
                            ' F_LoadSettings runs. If -i appears twice, the later value wins.
                            FIO.s_AlternateINI = CStr(param.GetValue(iarg + 1))
                            VBG.g_AlternateINI = FIO.s_AlternateINI
                            SetIni = True
                        End If
                    End If
                    If CStr(item.Chars(1)) = "w" Then
                        If iarg + 1 <= param.GetLength(0) - 1 Then
                            cl_T_WorkingDir = CStr(param.GetValue(iarg + 1))
                            SetWork = True
                        End If
                    End If
                    If CStr(item.Chars(1)) = "r" Then
                        If iarg + 1 <= param.GetLength(0) - 1 Then
                            cl_T_ResultsDir = CStr(param.GetValue(iarg + 1))
                            SetRes = True
                        End If
                    End If
                    ' -d takes no value. It makes the destination default from the settings and,
                    ' like the other switches, ends bare-argument collection.
                    If CStr(item.Chars(1)) = "d" Then
                        SetDefaultDest = True
                    End If
                Else
                    ' Bare arguments count only until the first switch that took effect. After
                    ' that every bare argument is ignored. The function name, source file and
                    ' destination file must therefore come first, in that order. A fourth bare
                    ' argument is dropped.
                    If SetIni = False And SetWork = False And SetRes = False And SetDefaultDest = False Then
                        If cl_T_CommandLineFunction = "" Then
                            cl_T_CommandLineFunction = item
                        ElseIf cl_T_CommandLineFile = "" Then
                            cl_T_CommandLineFile = item
                        ElseIf cl_T_DestinationFile = "" Then
                            cl_T_DestinationFile = item
                        End If
                    End If
                End If
            Next

            ' Exits with 5000, before anything is logged, when settings cannot be loaded.
            If Not FIO.F_LoadSettings() Then
                System.Environment.Exit(5000)
            End If
            ' Must follow F_LoadSettings and precede the defaults below, which read the fields it
            ' fills.
            F_TransferIniSettingsToCLM()

            ' The settings file name is used when no source file was given. The destination comes
            ' from the settings only when -d is present.
            If cl_T_CommandLineFile = "" Then cl_T_CommandLineFile = cl_T_FileName
            ' Example: "CorrectFile a.x9 -d" has no third bare argument, so the settings
            ' destination is used. "CorrectFile a.x9 b.x9 -d" keeps b.x9.
            If SetDefaultDest And cl_T_DestinationFile = "" Then cl_T_DestinationFile = cl_T_DestinationFileName

            ' The local cl_T_ResultsDir shadows the field of the same name, so Me is needed to
            ' read the setting.
            If Not SetRes Then
                cl_T_ResultsDir = Me.cl_T_ResultsDir
            Else
                ' When both -r and -w are given, the -w block below runs last, and its folder is
                ' what g_ax9workingDir keeps.
                If cl_T_ResultsDir <> "" Then
                    VBG.g_ax9workingDir = cl_T_ResultsDir
                End If
            End If

            ' Without -w, the working folder comes from the settings working directory and
            ' g_ax9workingDir is left unchanged. An empty -w value is kept as empty and can later
            ' be replaced by the source file's folder plus "\Images".
            If Not SetWork Then
                cl_T_WorkingDir = cl_T_SourceDir
            Else
                If cl_T_WorkingDir <> "" Then
                    VBG.g_ax9workingDir = cl_T_WorkingDir
                End If
            End If

            ' An unparsable version falls back to 1. Integer.Parse throws ArgumentNullException
            ' for Nothing, which this catch does not handle.
            Try
                x9qobj.VersionSourceRecord61 = Integer.Parse(cl_T_SourceRec61Version)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                x9qobj.VersionSourceRecord61 = 1
            End Try

            Try
                x9qobj.VersionDestRecord61 = Integer.Parse(cl_T_DestRec61Version)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                x9qobj.VersionDestRecord61 = 1
            End Try

            Try
                x9qobj.VersionSourceRecord68 = Integer.Parse(cl_T_SourceRec68Version)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                x9qobj.VersionSourceRecord68 = 1
            End Try

            Try
                x9qobj.VersionDestRecord68 = Integer.Parse(cl_T_DestRec68Version)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                x9qobj.VersionDestRecord68 = 1
            End Try


            Try
                ' A whole number too large for Int32 falls back to the default too. A decimal too
                ' large for a Double raises OverflowException, which skips the remaining setup and
                ' goes to the outer handler. An unset (Nothing) setting string converts to 0
                ' rather than to the default. Decimal values are read with the current culture's
                ' separator.
                x9qobj.MaxImageSize = Convert.ToInt32(cl_T_RepairMaxImageSize)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                ' This default does not survive. MaxImageSize is assigned again further down from
                ' the same setting, so this 130000 is replaced either by the converted value or by
                ' 140000.
                x9qobj.MaxImageSize = 130000
            End Try

            Try
                ' Only FormatException is caught, so empty or non-numeric text gives the default.
                ' Under a culture whose decimal mark is a comma, "4.2" is not rejected but read
                ' with the dot as a group separator, giving 42 rather than the default.
                cl_D_DimMinWidth = Convert.ToDouble(cl_T_DimMinWidth)
            Catch ex As FormatException
                cl_D_DimMinWidth = 4.2
            End Try

            Try
                cl_D_DimMaxWidth = Convert.ToDouble(cl_T_DimMaxWidth)
            Catch ex As FormatException
                cl_D_DimMaxWidth = 9.4
            End Try

            Try
                cl_D_DimMinHeight = Convert.ToDouble(cl_T_DimMinHeight)
            Catch ex As FormatException
                cl_D_DimMinHeight = 2.28
            End Try

            Try
                cl_D_DimMaxHeight = Convert.ToDouble(cl_T_DimMaxHeight)
            Catch ex As FormatException
                cl_D_DimMaxHeight = 4.52
            End Try

            ' The PC limits share the minimum defaults of 4.2 and 2.28 with the item limits. The
            ' maximum width default is 6.25 instead of 9.4, and these four values have no delta
            ' settings.
            Try
                cl_D_PCDimMinWidth = Convert.ToDouble(cl_T_PCDimMinWidth)
            Catch ex As FormatException
                cl_D_PCDimMinWidth = 4.2
            End Try

            Try
                cl_D_PCDimMaxWidth = Convert.ToDouble(cl_T_PCDimMaxWidth)
            Catch ex As FormatException
                cl_D_PCDimMaxWidth = 6.25
            End Try

            Try
                cl_D_PCDimMinHeight = Convert.ToDouble(cl_T_PCDimMinHeight)
            Catch ex As FormatException
                cl_D_PCDimMinHeight = 2.28
            End Try

            Try
                cl_D_PCDimMaxHeight = Convert.ToDouble(cl_T_PCDimMaxHeight)
            Catch ex As FormatException
                cl_D_PCDimMaxHeight = 4.52
            End Try

            Try
                cl_D_DimMaxHeightDelta = Convert.ToDouble(cl_T_DimMaxHeightDelta)
            Catch ex As FormatException
                cl_D_DimMaxHeightDelta = 0.6
            End Try

            Try
                cl_D_DimMaxWidthDelta = Convert.ToDouble(cl_T_DimMaxWidthDelta)
            Catch ex As FormatException
                cl_D_DimMaxWidthDelta = 0.5
            End Try

            ' Convert.ToInt32 on text accepts whole numbers only. "414.5" throws FormatException
            ' and gives 414, and "99999999999" throws OverflowException and also gives the
            ' default.
            Try
                cl_I_CompMinFrontSize = Convert.ToInt32(cl_T_CompMinFrontSize)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                cl_I_CompMinFrontSize = 414
            End Try

            Try
                cl_I_CompMaxFrontSize = Convert.ToInt32(cl_T_CompMaxFrontSize)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                cl_I_CompMaxFrontSize = 140000
            End Try

            Try
                cl_I_CompMinBackSize = Convert.ToInt32(cl_T_CompMinBackSize)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                cl_I_CompMinBackSize = 414
            End Try

            Try
                cl_I_CompMaxBackSize = Convert.ToInt32(cl_T_CompMaxBackSize)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                cl_I_CompMaxBackSize = 100000
            End Try

            Try
                ' A value such as "1" makes DepositSlipAsPCSize True at the assignment below, but
                ' the Yes/No setting overwrites it before any function runs.
                cl_I_DepositSlipAsPCSize = Convert.ToInt32(cl_T_nDepositSlipAsPCSize)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                cl_I_DepositSlipAsPCSize = 0
            End Try


            ' Darkness defaults: front 2.1 to 39 and back 0 to 39. They are passed to
            ' SetQADarknessParams as min front, max front, min back, max back.
            Try
                cl_D_MinFront = Convert.ToDouble(cl_T_DarkMinFront)
            Catch ex As FormatException
                cl_D_MinFront = 2.1
            End Try

            Try
                cl_D_MaxFront = Convert.ToDouble(cl_T_DarkMaxFront)
            Catch ex As FormatException
                cl_D_MaxFront = 39
            End Try

            Try
                cl_D_MinBack = Convert.ToDouble(cl_T_DarkMinBack)
            Catch ex As FormatException
                cl_D_MinBack = 0
            End Try

            Try
                cl_D_MaxBack = Convert.ToDouble(cl_T_DarkMaxBack)
            Catch ex As FormatException
                cl_D_MaxBack = 39
            End Try

            ' Confidence defaults are 94 for aux on-us, routing and on-us, and 0 for amount. They
            ' are passed to SetQAConfidenceParams in that order.
            Try
                cl_D_MinAuxOnUs = Convert.ToDouble(cl_T_ConfMinAuxOnUs)
            Catch ex As FormatException
                cl_D_MinAuxOnUs = 94
            End Try

            Try
                cl_D_MinRoute = Convert.ToDouble(cl_T_ConfMinRoute)
            Catch ex As FormatException
                cl_D_MinRoute = 94
            End Try

            Try
                cl_D_MinOnUs = Convert.ToDouble(cl_T_ConfMinOnUs)
            Catch ex As FormatException
                cl_D_MinOnUs = 94
            End Try

            Try
                cl_D_MinAmount = Convert.ToDouble(cl_T_ConfMinAmount)
            Catch ex As FormatException
                cl_D_MinAmount = 0
            End Try

            Try
                ' An unreadable value defaults to 80, which is not 0, so the later IRD switch-off
                ' branch is taken only when the setting literally parses to 0.
                cl_D_MinMicrConfidence = Convert.ToDouble(cl_T_MinMicrConfidence)
            Catch ex As FormatException
                cl_D_MinMicrConfidence = 80
            End Try

            Try
                cl_D_MinRCCThreshold = Convert.ToDouble(cl_T_MinRCCThreshold)
            Catch ex As FormatException
                cl_D_MinRCCThreshold = 100
            End Try

            ' Skew defaults to 10 for each side, each corner limit to 1, spot width and height to
            ' 3, and spot density to 100.
            Try
                cld_FrontSkew = Convert.ToDouble(cl_T_FrontSkew)
            Catch ex As FormatException
                cld_FrontSkew = 10
            End Try

            Try
                cld_BackSkew = Convert.ToDouble(cl_T_BackSkew)
            Catch ex As FormatException
                cld_BackSkew = 10
            End Try

            Try
                cld_UpperLeft = Convert.ToDouble(cl_T_FTCUpperLeft)
            Catch ex As FormatException
                cld_UpperLeft = 1
            End Try

            Try
                cld_LowerLeft = Convert.ToDouble(cl_T_FTCLowerLeft)
            Catch ex As FormatException
                cld_LowerLeft = 1
            End Try

            Try
                cld_UpperRight = Convert.ToDouble(cl_T_FTCUpperRight)
            Catch ex As FormatException
                cld_UpperRight = 1
            End Try

            Try
                cld_LowerRight = Convert.ToDouble(cl_T_FTCLowerRight)
            Catch ex As FormatException
                cld_LowerRight = 1
            End Try

            Try
                cld_BTCUpperLeft = Convert.ToDouble(cl_T_BTCUpperLeft)
            Catch ex As FormatException
                cld_BTCUpperLeft = 1
            End Try

            Try
                cld_BTCLowerLeft = Convert.ToDouble(cl_T_BTCLowerLeft)
            Catch ex As FormatException
                cld_BTCLowerLeft = 1
            End Try

            Try
                cld_BTCUpperRight = Convert.ToDouble(cl_T_BTCUpperRight)
            Catch ex As FormatException
                cld_BTCUpperRight = 1
            End Try

            Try
                cld_BTCLowerRight = Convert.ToDouble(cl_T_BTCLowerRight)
            Catch ex As FormatException
                cld_BTCLowerRight = 1
            End Try

            Try
                FrontSpotWidth = Convert.ToInt32(cl_T_FrontSpotWidth)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                FrontSpotWidth = 3
            End Try

            Try
                FrontSpotHeight = Convert.ToInt32(cl_T_FrontSpotHeight)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                FrontSpotHeight = 3
            End Try

            Try
                FrontSpotDensity = Convert.ToInt32(cl_T_FrontSpotDensity)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                FrontSpotDensity = 100
            End Try

            Try
                BackSpotWidth = Convert.ToInt32(cl_T_BackSpotWidth)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                BackSpotWidth = 3
            End Try

            Try
                BackSpotHeight = Convert.ToInt32(cl_T_BackSpotHeight)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                BackSpotHeight = 3
            End Try

            Try
                BackSpotDensity = Convert.ToInt32(cl_T_BackSpotDensity)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                BackSpotDensity = 100
            End Try

            ' The library is configured only after every value has been parsed, so a default
            ' chosen above is what the library receives. The four compression sizes go as min
            ' front, max front, min back, max back.
            x9qobj.SetQACompressionSizeParams(cl_I_CompMinFrontSize, cl_I_CompMaxFrontSize, cl_I_CompMinBackSize, cl_I_CompMaxBackSize)
            x9qobj.SetQAConfidenceParams(cl_D_MinAuxOnUs, cl_D_MinRoute, cl_D_MinOnUs, cl_D_MinAmount)
            x9qobj.SetQADarknessParams(cl_D_MinFront, cl_D_MaxFront, cl_D_MinBack, cl_D_MaxBack)
            ' The argument order interleaves minimums and maximums: min width, min height, max
            ' width, max height, then the height delta and the width delta. Swapping them would
            ' silently exchange limits.
            x9qobj.SetQADimensionParams(cl_D_DimMinWidth, cl_D_DimMinHeight, cl_D_DimMaxWidth, cl_D_DimMaxHeight, cl_D_DimMaxHeightDelta, cl_D_DimMaxWidthDelta)

            x9qobj.SetQAPCDimensionParams(cl_D_PCDimMinWidth, cl_D_PCDimMinHeight, cl_D_PCDimMaxWidth, cl_D_PCDimMaxHeight)
            ' CInt rounds halves to even: 80.5 becomes 80 and 81.5 becomes 82.
            x9qobj.MinMicrConfidence = CInt(cl_D_MinMicrConfidence)
            x9qobj.DepositSlipAsPCSize = (cl_I_DepositSlipAsPCSize <> 0)

            ' Front corners come first, then back corners, each group in upper-left, lower-left,
            ' upper-right, lower-right order.
            x9qobj.SetQACornerParams(cld_UpperLeft, cld_LowerLeft, cld_UpperRight, cld_LowerRight, cld_BTCUpperLeft, cld_BTCLowerLeft, cld_BTCUpperRight, cld_BTCLowerRight)
            x9qobj.SetQASkewParams(cld_FrontSkew, cld_BackSkew)
            ' Front width, height and density come first, then the same three for the back.
            x9qobj.SetQASpotParams(FrontSpotWidth, FrontSpotHeight, FrontSpotDensity, BackSpotWidth, BackSpotHeight, BackSpotDensity)

            ' Both folders fall back to the source file's folder only when no results folder came
            ' from -r or the settings and a source file is named. A working folder that is already
            ' set is kept. For a bare file name, GetDirectoryName returns an empty string.
            If cl_T_ResultsDir.Length() = 0 And cl_T_CommandLineFile <> "" Then
                If cl_T_WorkingDir.Length() = 0 Then
                    cl_T_WorkingDir = Path.GetDirectoryName(cl_T_CommandLineFile) + "\Images"
                End If
                cl_T_ResultsDir = Path.GetDirectoryName(cl_T_CommandLineFile)
            End If

            ' DestinationFile may be empty here when there was no third bare argument and no -d.
            ' TestBadCharacters clears it anyway, and CorrectMICR assigns it again.
            x9qobj.WorkingDirectory = cl_T_WorkingDir
            x9qobj.DestinationFile = cl_T_DestinationFile

            ' Report names keep the full source file name and add a suffix. "day1.x9" with working
            ' folder "C:\work" gives "C:\work\day1.x9.lst", ".xml" and ".ana".
            cl_T_AuxFile = Path.GetFileName(cl_T_CommandLineFile)
            ' With an empty working folder these names start with a backslash, for example
            ' "\day1.x9.lst". CorrectMICR later builds its list path from this PickFile value.
            cl_T_PickFile = cl_T_WorkingDir + "\" + cl_T_AuxFile + ".lst"
            x9qobj.PickFile = cl_T_PickFile
            cl_T_ReportFile = cl_T_WorkingDir + "\" + cl_T_AuxFile + ".xml"
            x9qobj.ReportFile = cl_T_ReportFile
            cl_T_AnalysisFile = cl_T_WorkingDir + "\" + cl_T_AuxFile + ".ana"
            x9qobj.AnalysisFile = cl_T_AnalysisFile
            x9qobj.AuxillaryFile = ""


            ' The log line is the date and long time in brackets, two spaces, then each argument
            ' with a leading space. "TestFile a.x9" gives "[date time]   TestFile a.x9", with
            ' three spaces before the function name.
            Dim dt As Date = Today
            Dim currentTime As Date = TimeOfDay
            message = "[" + dt.ToShortDateString + " " + currentTime.ToLongTimeString + "]" + "  "
            For iarg = 1 To param.GetLength(0) - 1
                message += " " + param.GetValue(iarg)
            Next
            ' Written before the GUI check, so a hand-over to the desktop interface also records
            ' the arguments.
            VBG.logMessage(message)

            ' This is the only path that returns instead of ending the process. GUI operation is
            ' signalled through g_GUIMode. A -w folder is handed to the settings object.
            If cl_T_CommandLineFunction = "" Then
                message = "No command line function detected - transferring to GUI operation."
                VBG.logMessage(message)
                If (SetWork AndAlso cl_T_WorkingDir <> "") Then
                    cl_T_SourceDir = cl_T_WorkingDir
                    FIO.s_WorkingDirectory = cl_T_WorkingDir
                End If
                ' Nothing below runs on this path. No function is called, no exit code is set, and
                ' the process keeps running.
                VBG.g_GUIMode = 1
                Return
            End If

            ' Commands are refused with 5000 while g_defaultSettings is positive. The command line
            ' has already been logged by then.
            If VBG.g_defaultSettings > 0 Then
                System.Environment.Exit(5000)
            End If

            Dim T_TIFFFilePath As String = ""
            Dim maxImageSize As Integer

            Dim federalFormat As Integer
            Dim repairThreshold As Integer
            Dim convertImages As Integer
            Dim bundleLimit As Integer
            Dim qtversion As String = ""
            Dim versionMajor, versionMinor, versionBuild, versionRevision As Integer

            Dim iSourceEncoding As Integer
            Dim tagByteOrder As Integer
            Dim opTypeByteOrder As Integer
            Dim opTypeEncoding As Integer

            Dim tiffOrder As Boolean
            Dim convertfirstdeposit As Integer
            Dim itemCount As Integer

            Dim CheckCorrectedFile As String = ""
            Dim destadjust As String = ""

            ' Comparisons are exact and case-sensitive. Only "EBCDIC" selects 1, and any other
            ' text, including empty, selects 2. Byte order works the same way with "Intel".
            If cl_C_Encoding = "EBCDIC" Then
                iSourceEncoding = 1
            Else : iSourceEncoding = 2
            End If

            If cl_C_ByteOrder = "Intel" Then
                tagByteOrder = 1
            Else : tagByteOrder = 2
            End If

            ' Here unrecognised text gives 0 rather than the other value.
            If cl_C_OpTypeEncoding = "EBCDIC" Then
                opTypeEncoding = 1
            ElseIf cl_C_OpTypeEncoding = "ASCII" Then
                opTypeEncoding = 2
            Else : opTypeEncoding = 0
            End If

            If cl_C_OpTypeByteOrder = "Intel" Then
                opTypeByteOrder = 1
            ElseIf cl_C_OpTypeByteOrder = "Motorola" Then
                opTypeByteOrder = 2
            Else : opTypeByteOrder = 0
            End If

            ' The byte order is passed before the encoding. "Motorola" with "ASCII" gives (2, 2),
            ' while "motorola" gives 0 because the comparison is exact.
            x9qobj.SetQATypeParams(opTypeByteOrder, opTypeEncoding)

            ' Only the exact text "Intel" gives True. "Motorola", empty text and any other value
            ' give False.
            If cl_C_TIFFByteOrder = "Intel" Then
                tiffOrder = True
            Else
                tiffOrder = False
            End If

            ' Only the exact text "False" turns federal format off. Empty or any other value turns
            ' it on.
            If cl_C_FederalFormat = "False" Then
                federalFormat = 0
            Else
                federalFormat = 1
            End If

            x9qobj.FederalFormat = (federalFormat <> 0)


            ' Only CorrectFile passes this 1 or 0 to the library.
            If cl_B_ConvertImages = True Then
                convertImages = 1
            Else
                convertImages = 0
            End If

            If cl_B_RepairImages = True Then
                x9qobj.RepairImages = True
            Else
                x9qobj.RepairImages = False
            End If

            Try
                Convert.ToInt32((cl_T_nUp))
            Catch
            End Try

            ' This reads the same setting a second time and overwrites MaxImageSize, so this is
            ' the value the library keeps. Here any failure, including a number too large for
            ' Int32, falls back to 140000.
            Try
                maxImageSize = Convert.ToInt32((cl_T_RepairMaxImageSize))
            Catch
                maxImageSize = 140000
            End Try
            x9qobj.MaxImageSize = maxImageSize


            ' The defaults are repair threshold 6 and bundle limit 5.
            Try
                ' "6.5" or empty text fails to convert and gives 6. A Nothing setting converts to
                ' 0 without an exception, so 0 is passed.
                repairThreshold = Convert.ToInt32((cl_T_RepairThreshold))
            Catch
                repairThreshold = 6
            End Try
            x9qobj.RepairThreshold = repairThreshold



            Try
                bundleLimit = Convert.ToInt32((cl_T_BundleLimit))
            Catch
                bundleLimit = 5
            End Try
            x9qobj.MaxBundleItems = bundleLimit

            ' This replaces the DepositSlipAsPCSize value derived from the numeric setting
            ' earlier, so the Yes/No setting decides.
            If cl_B_DepositSlipAsPCSize = True Then
                x9qobj.DepositSlipAsPCSize = True
            Else
                x9qobj.DepositSlipAsPCSize = False
            End If

            ' These two properties are set for every function, but only the library code decides
            ' which functions read them.
            If cl_B_TestAllItems = True Then
                x9qobj.EnableTestAllItems = True
            Else
                x9qobj.EnableTestAllItems = False
            End If
            If cl_B_TestMicrUpsideDown = True Then
                x9qobj.EnableTestMicrUpsideDown = True
            Else
                x9qobj.EnableTestMicrUpsideDown = False
            End If


            ' Addition acts as a bitwise Or here because each flag is added at most once and all
            ' bits differ.
            If cl_B_OpValidEOFB Then
                ' Example: EOFB, G4 compression and dimension checks enabled give 1048576 + 256 +
                ' 4 = 1048836.
                testoptions = testoptions + TTP_NOTEOFB
            End If

            If cl_B_OpCompG4 Then
                testoptions = testoptions + TTP_COMPRESSIONG4
            End If

            If cl_B_OpCompSize = True Then
                testoptions = testoptions + TTP_COMPRESSEDSIZE
            End If

            If cl_B_OpDimensions = True Then
                testoptions = testoptions + TTP_DIMENSION
            End If

            If cl_B_OpDecompression = True Then
                testoptions = testoptions + TTP_DECOMPRESSION
            End If

            If cl_B_OpDarkness = True Then
                testoptions = testoptions + TTP_DARKNESS
            End If

            If cl_B_OpMICRMismatch = True Then
                testoptions = testoptions + TTP_MICRMISMATCH
            End If

            ' This property is set whatever the other flags are, and the RCC threshold branch
            ' after ConvertOptions can set it to False again.
            If cl_B_OpIRDMicrMismatch = True Then
                x9qobj.EnableIRDMicrMatch = True
            Else
                x9qobj.EnableIRDMicrMatch = False
            End If

            If cl_B_OpResolution = True Then
                testoptions = testoptions + TTP_RESOLUTION
            End If

            If cl_B_OpBW = True Then
                testoptions = testoptions + TTP_BW
            End If

            If cl_B_OpMissingImage = True Then
                testoptions = testoptions + TTP_IMAGEMISSING
            End If

            If cl_B_OpNotTIFF = True Then
                testoptions = testoptions + TTP_NOTTIFF
            End If

            If cl_B_OpWrongDataType = True Then
                testoptions = testoptions + TTP_DATATYPE
            End If

            If cl_B_OpDataMismatch = True Then
                testoptions = testoptions + TTP_MISSMATCH
            End If

            If cl_B_OpOrientation = True Then
                testoptions = testoptions + TTP_ORIENTATION
            End If

            If cl_B_OpMultipleStrips = True Then
                testoptions = testoptions + TTP_MULTISTRIP
            End If

            If cl_B_OpX937Format = True Then
                testoptions = testoptions + TTP_X937FORMAT
            End If

            If cl_B_OpRes200dpi = True Then
                testoptions = testoptions + TTP_RESOLUTION200
            End If

            If cl_B_OpFillOrder = True Then
                testoptions = testoptions + TTP_FILL
            End If

            If cl_B_OpPhotoInterp = True Then
                testoptions = testoptions + TTP_PHOTOINTERP
            End If

            If cl_B_OpEndianDir = True Then
                testoptions = testoptions + TTP_ENDIAN
            End If

            If cl_B_OpMissingTags = True Then
                testoptions = testoptions + TTP_TAGSMISSING
            End If

            If cl_B_OPTIFFOptions = True Then
                testoptions = testoptions + TTP_TIFFOPTIONS
            End If

            If cl_B_OpSubFile = True Then
                testoptions = testoptions + TTP_SUBFILE
            End If

            If cl_B_OpPrivateTags = True Then
                testoptions = testoptions + TTP_PRIVATETAGS
            End If

            If cl_B_OpPrintReady = True Then
                testoptions = testoptions + TTP_PRINTREADYTEST
            End If

            If cl_B_OpBalance = True Then
                testoptions = testoptions + TTP_EXCHANGENOTBALANCED
            End If

            If cl_B_OpType = True Then
                testoptions = testoptions + TTP_FILETYPE
            End If

            ' With spot noise, skew and turned corners all enabled, IQAoptions is 512 + 256 + 1024
            ' = 1792. Those numbers coincide with TTP_MULTISTRIP, TTP_COMPRESSIONG4 and
            ' TTP_RESOLUTION200, which is why the two masks must be kept apart.
            If cl_B_OpSpotNoise = True Then
                IQAoptions = IQAoptions + TTP_IQASPOTNOISE
            End If

            If cl_B_OpImageSkew = True Then
                IQAoptions = IQAoptions + TTP_IQAIMAGESKEW
            End If

            If cl_B_OpCorners = True Then
                IQAoptions = IQAoptions + TTP_IQATURNEDCORNERS
            End If

            ' ConvertOptions gets the configured mask before the Select Case. CorrectMICR later
            ' rebuilds only the local testoptions, so ConvertOptions still holds the configured
            ' mask while CorrectMICR runs.
            x9qobj.ConvertOptions = testoptions
            ' With MICR confidence 0 and an RCC threshold above 50, the IRD MICR match set earlier
            ' is switched off and the threshold is passed on. An unreadable threshold defaults to
            ' 100, so in that case a confidence of 0 alone takes this branch.
            If cl_D_MinMicrConfidence = 0 And cl_D_MinRCCThreshold > 50 Then
                x9qobj.EnableIRDMicrMatch = False
                ' CInt rounds halves to even, so a threshold of 75.5 is passed as 76 and 74.5 as
                ' 74.
                x9qobj.NotOriginallyPaperThreshold = CInt(cl_D_MinRCCThreshold)
            End If


            Try
                ' This text survives only when the final code is 0. A clean that deletes nothing,
                ' for example, logs "Completed successfully." and exits with 0.
                T_Response = "Completed successfully."
                Select Case cl_T_CommandLineFunction

                    Case "CorrectFile"
                        ' convertfirstdeposit is never assigned, so it is passed as 0.
                        errorcode = x9qobj.ConvertFrom937Ex(cl_T_CommandLineFile, iSourceEncoding, tagByteOrder, tiffOrder, convertImages, convertfirstdeposit, cl_T_SetInputData, CheckCorrectedFile, itemCount)

                        If errorcode = 0 Then
                            T_Response = "Pass - "
                            T_Response += "CorrectFile Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                        Else
                            ' There is no separator between the code and the label. Error 7 gives
                            ' "Fail - Returned with error = 7CorrectFile Report", a line break,
                            ' then the report text.
                            T_Response = String.Format("Fail - Returned with error = {0}", errorcode)
                            T_Response += "CorrectFile Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            ' Negated so the final block keeps the report text above instead of
                            ' replacing it with the short "Returned with error" line. It is made
                            ' positive again before the process exits.
                            errorcode = -errorcode
                        End If
                        Dim targetFolder = cl_T_WorkingDir
                        Dim sourceFolder = cl_T_ResultsDir
                        Dim filename = System.IO.Path.GetFileName(cl_T_CommandLineFile)

                        ' The log source keeps the extension here, so "day1.x9" gives
                        ' "day1.x9.log" in the working folder. TestFile, TestBadCharacters and
                        ' CorrectMICR drop it.
                        Dim sourcepath = cl_T_WorkingDir + "\" + filename + ".log"
                        Dim targetpath = cl_T_ResultsDir + "\" + System.IO.Path.GetFileName(filename) + ".log"
                        ' A failed copy is only logged and leaves the exit code unchanged. It does
                        ' overwrite T_Response, so the final log line shows the copy paths instead
                        ' of the report.
                        Try
                            ' The True argument overwrites an older log of the same name in the
                            ' results folder. A missing source log or missing folder throws, and
                            ' the handler below catches it.
                            File.Copy(sourcepath, targetpath, True)
                        Catch ex As Exception
                            T_Response = "There was a problem copying the log file to the results directory " + vbCrLf
                            VBG.logMessage(T_Response)
                            T_Response = "Source: " + sourcepath + " Destination: " + targetpath + vbCrLf
                            VBG.logMessage(T_Response)

                        End Try

                    Case "CorrectBadCharacters"
                        ' BadCharCorrection works on the DestinationFile set earlier.
                        ' CheckCorrectedFile is not passed to it and is still empty, so the report
                        ' part of the text is empty. No log file is copied for this function.
                        errorcode = x9qobj.BadCharCorrection(cl_T_CommandLineFile)
                        If errorcode = 0 Then
                            T_Response = "Pass - "
                            T_Response += "CorrectBadCharacters Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                        Else
                            T_Response = String.Format("Fail - Returned with error = {0}", errorcode)
                            T_Response += "CorrectBadCharacters Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            errorcode = -errorcode
                        End If
                    Case "TIFFCorrect"
                        ' Example: source "C:\in\a.tif" with results folder "C:\out" and no
                        ' destination gives "C:\out\a.tif". If the results folder is the source's
                        ' own folder, the destination path equals the source path.
                        If cl_T_DestinationFile = "" Or cl_T_DestinationFile = "*" Then
                            destadjust = Path.Combine(cl_T_ResultsDir, Path.GetFileName(cl_T_CommandLineFile))
                        Else
                            destadjust = cl_T_DestinationFile
                        End If
                        ' The library result goes through CInt. A nonzero code is negated, so the
                        ' final block keeps the "Fail" text and the exit code is the positive
                        ' value.
                        errorcode = CInt(x9qobj.TIFFCorrect(cl_T_CommandLineFile, destadjust, 1))
                        If errorcode = 0 Then
                            T_Response = "Pass - "
                            T_Response += "TIFFCorrect" + vbCrLf
                        Else
                            T_Response = String.Format("Fail - Returned with error = {0}", errorcode)
                            T_Response += "TIFFCorrect" + vbCrLf
                            errorcode = -errorcode
                        End If

                    Case "TIFFImageCorrect"
                        If cl_T_DestinationFile = "" Or cl_T_DestinationFile = "*" Then
                            destadjust = Path.Combine(cl_T_ResultsDir, Path.GetFileName(cl_T_CommandLineFile))
                        Else
                            destadjust = cl_T_DestinationFile
                        End If
                        errorcode = CInt(x9qobj.TIFFImageCorrect(cl_T_CommandLineFile, destadjust, 1))
                        If errorcode = 0 Then
                            T_Response = "Pass - "
                            T_Response += "TIFFImageCorrect" + vbCrLf
                            ' CheckCorrectedFile is not passed to TIFFImageCorrect, so it is still
                            ' empty here and adds nothing to the text.
                            T_Response += CheckCorrectedFile
                        Else
                            T_Response = String.Format("Fail - Returned with error = {0}", errorcode)
                            T_Response += "TIFFImageCorrect" + vbCrLf
                            errorcode = -errorcode
                        End If


                    Case "ConvertToUCD"
                        ' Only the source path is passed. The report text stays empty because
                        ' CheckCorrectedFile is not given to the call.
                        errorcode = x9qobj.ConvertToUCD(cl_T_CommandLineFile)
                        If errorcode = 0 Then
                            T_Response = "Pass - "
                            T_Response += "ConvertToUCD Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                        Else
                            T_Response = String.Format("Fail - Returned with error = {0}", errorcode)
                            T_Response += "ConvertToUCD Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            errorcode = -errorcode
                        End If

                        Dim targetFolder = cl_T_WorkingDir
                        Dim sourceFolder = cl_T_ResultsDir
                        Dim filename = System.IO.Path.GetFileName(cl_T_CommandLineFile)

                        Dim sourcepath = cl_T_WorkingDir + "\" + filename + ".log"
                        Dim targetpath = cl_T_ResultsDir + "\" + System.IO.Path.GetFileName(filename) + ".log"
                        Try
                            File.Copy(sourcepath, targetpath, True)
                        Catch ex As Exception
                            T_Response = "There was a problem copying the log file to the results directory " + vbCrLf
                            VBG.logMessage(T_Response)
                            T_Response = "Source: " + sourcepath + " Destination: " + targetpath + vbCrLf
                            VBG.logMessage(T_Response)

                        End Try


                    ' GetVersion failures are not negated, so they are reported through the final
                    ' "Returned with error" line.
                    Case "GetVersion"
                        ' On success the logged line is just the version text returned in
                        ' qtversion, and the exit code is 0.
                        errorcode = CInt(x9qobj.GetVersion(qtversion, versionMajor, versionMinor, versionBuild, versionRevision))
                        If errorcode = 0 Then
                            T_Response = qtversion
                        End If

                    Case "TestFile"
                        ' testoptions and IQAoptions carry the configured tests. The problem count
                        ' comes back in datadirfiledelete, and the report text in
                        ' CheckCorrectedFile.
                        errorcode = CInt(x9qobj.TestExchangeReadyEx(cl_T_CommandLineFile, TestToleranceMask, testoptions, IQAoptions, datadirfiledelete, CheckCorrectedFile, itemCount))
                        If errorcode = 0 Then
                            T_Response = "Pass - "
                            T_Response += "TestFile Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                        ElseIf errorcode = 132 Or errorcode = 138 Or errorcode = 150 Or errorcode = 151 Then
                            If datadirfiledelete > 0 Then
                                ' Format with "g" writes the integer as plain digits, so 150
                                ' becomes "150".
                                T_Response = Format(errorcode, "g")
                                T_Response = "Fail - Returned with error = " + T_Response + " and Problem Count = "
                                T_Response += Format(datadirfiledelete, "g")
                            Else
                                T_Response = "Pass - "
                                errorcode = 0
                            End If
                            T_Response += "TestFile Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            ' Checked because the pass path above has already set the code to 0.
                            If errorcode > 0 Then
                                errorcode = -errorcode
                            End If
                        ElseIf errorcode = 152 Then
                            ' When the balance test was requested and no problems were counted,
                            ' the count is set to 1. It is appended straight after the text,
                            ' giving "Fail - file is not balanced.1TestFile Report".
                            If (testoptions And TTP_EXCHANGENOTBALANCED) > 0 Then
                                If datadirfiledelete = 0 Then
                                    datadirfiledelete = 1
                                    T_Response = Format(errorcode, "g")
                                    T_Response = "Fail - file is not balanced."
                                    T_Response += Format(datadirfiledelete, "g")
                                    T_Response += "TestFile Report" + vbCrLf
                                    T_Response += CheckCorrectedFile
                                    errorcode = -errorcode
                                Else
                                    T_Response = Format(errorcode, "g")
                                    T_Response = "Fail - Returned with error = " + T_Response + " and Problem Count = "
                                    T_Response += Format(datadirfiledelete, "g")
                                    T_Response += "TestFile Report" + vbCrLf
                                    T_Response += CheckCorrectedFile
                                    errorcode = -errorcode
                                End If
                            Else
                                ' Reached when the library reports 152 but the balance test was
                                ' not requested. It is handled like any other failure.
                                T_Response = Format(errorcode, "g")
                                T_Response = "Fail - Returned with error = " + T_Response + " and Problem Count = "
                                T_Response += Format(datadirfiledelete, "g")
                                T_Response += "TestFile Report" + vbCrLf
                                T_Response += CheckCorrectedFile
                                errorcode = -errorcode
                            End If
                        ElseIf errorcode = 161 Then
                            ' Same handling as 152, keyed to the file-type test.
                            If (testoptions And TTP_FILETYPE) > 0 Then
                                If datadirfiledelete = 0 Then
                                    datadirfiledelete = 1
                                    T_Response = Format(errorcode, "g")
                                    T_Response = "Fail - File is wrong type."
                                    T_Response += Format(datadirfiledelete, "g")
                                    T_Response += "TestFile Report" + vbCrLf
                                    T_Response += CheckCorrectedFile
                                    errorcode = -errorcode
                                Else
                                    T_Response = Format(errorcode, "g")
                                    T_Response = "Fail - Returned with error = " + T_Response + " and Problem Count = "
                                    T_Response += Format(datadirfiledelete, "g")
                                    T_Response += "TestFile Report" + vbCrLf
                                    T_Response += CheckCorrectedFile
                                    errorcode = -errorcode
                                End If
                            Else
                                T_Response = Format(errorcode, "g")
                                T_Response = "Fail - Returned with error = " + T_Response + " and Problem Count = "
                                T_Response += Format(datadirfiledelete, "g")
                                T_Response += "TestFile Report" + vbCrLf
                                T_Response += CheckCorrectedFile
                                errorcode = -errorcode
                            End If
                        ElseIf errorcode = 156 Then
                            T_Response = Format(errorcode, "g")
                            ' The problem count is appended straight after the code. With count 0,
                            ' error 156 reads "Fail - Null or bad characters detected - Error =
                            ' 1560TestFile Report".
                            T_Response = "Fail - Null or bad characters detected - Error = " + T_Response
                            T_Response += Format(datadirfiledelete, "g")
                            T_Response += "TestFile Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            errorcode = -errorcode
                        ElseIf errorcode = 24 Then
                            T_Response = Format(errorcode, "g")
                            ' Example with count 0: "Fail - I/O or file format error = 240TestFile
                            ' Report". The exit code is 24.
                            T_Response = "Fail - I/O or file format error = " + T_Response
                            T_Response += Format(datadirfiledelete, "g")
                            T_Response += "TestFile Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            errorcode = -errorcode
                        Else
                            T_Response = Format(errorcode, "g")
                            T_Response = "Fail - Returned with error = " + T_Response + " and Problem Count = "
                            T_Response += Format(datadirfiledelete, "g")
                            T_Response += "TestFile Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            errorcode = -errorcode
                        End If
                        Dim targetFolder = cl_T_ResultsDir
                        Dim sourceFolder = cl_T_WorkingDir
                        Dim filename = System.IO.Path.GetFileName(cl_T_CommandLineFile)

                        ' The log is looked up by the file name without its extension but copied
                        ' under the full name. "C:\in\day1.x9" with working folder "C:\work" reads
                        ' "C:\work\day1.log" and writes "day1.x9.log" in the results folder.
                        ' CorrectFile and ConvertToUCD read "day1.x9.log" instead.
                        Dim sourcepath = cl_T_WorkingDir + "\" + Path.GetFileNameWithoutExtension(filename) + ".log"
                        Dim targetpath = cl_T_ResultsDir + "\" + System.IO.Path.GetFileName(filename) + ".log"
                        Try
                            ' The copy runs whatever the test result was. A missing log changes
                            ' only the text that is logged, not the exit code.
                            File.Copy(sourcepath, targetpath, True)
                        Catch ex As Exception
                            T_Response = "There was a problem copying the log file to the results directory " + vbCrLf
                            VBG.logMessage(T_Response)
                            T_Response = "Source: " + sourcepath + " Destination: " + targetpath + vbCrLf
                            VBG.logMessage(T_Response)

                        End Try

                    ' DestinationFile is cleared for this test. CorrectBadCharacters keeps the
                    ' destination set earlier.
                    Case "TestBadCharacters"
                        x9qobj.DestinationFile = ""
                        ' The result is read as the test outcome. 0 means no bad characters, and
                        ' 156 and 24 get their own messages.
                        errorcode = x9qobj.BadCharCorrection(cl_T_CommandLineFile)
                        If errorcode = 0 Then
                            ' There is no separator, so the logged text begins "Pass - no bad
                            ' characters foundTestBadCharacters Report".
                            T_Response = "Pass - no bad characters found"
                            T_Response += "TestBadCharacters Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                        ElseIf errorcode = 156 Then
                            T_Response = Format(errorcode, "g")
                            T_Response = "Fail - Null or bad characters detected - Error = " + T_Response
                            ' datadirfiledelete is still 0 because TestExchangeReadyEx was not
                            ' called. Error 156 therefore reads "Fail - Null or bad characters
                            ' detected - Error = 1560TestBadCharacters Report".
                            T_Response += Format(datadirfiledelete, "g")
                            T_Response += "TestBadCharacters Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            errorcode = -errorcode
                        ElseIf errorcode = 24 Then
                            T_Response = Format(errorcode, "g")
                            T_Response = "Fail - I/O or file format error = " + T_Response
                            T_Response += Format(datadirfiledelete, "g")
                            T_Response += "TestBadCharacters Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            errorcode = -errorcode
                        Else
                            T_Response = Format(errorcode, "g")
                            T_Response = "Fail - Returned with error = " + T_Response + " and Problem Count = "
                            T_Response += Format(datadirfiledelete, "g")
                            T_Response += "TestBadCharacters Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            errorcode = -errorcode
                        End If
                        Dim targetFolder = cl_T_ResultsDir
                        Dim sourceFolder = cl_T_WorkingDir
                        Dim filename = System.IO.Path.GetFileName(cl_T_CommandLineFile)

                        Dim sourcepath = cl_T_WorkingDir + "\" + Path.GetFileNameWithoutExtension(filename) + ".log"
                        Dim targetpath = cl_T_ResultsDir + "\" + System.IO.Path.GetFileName(filename) + ".log"
                        Try
                            File.Copy(sourcepath, targetpath, True)
                        Catch ex As Exception
                            T_Response = "There was a problem copying the log file to the results directory " + vbCrLf
                            VBG.logMessage(T_Response)
                            T_Response = "Source: " + sourcepath + " Destination: " + targetpath + vbCrLf
                            VBG.logMessage(T_Response)

                        End Try

                    Case "CorrectMICR"
                        ' The configured test flags are discarded. Only the decompression and
                        ' MICR-mismatch tests run, with no IQA tests.
                        testoptions = 0
                        IQAoptions = 0

                        testoptions = testoptions + TTP_DECOMPRESSION
                        testoptions = testoptions + TTP_MICRMISMATCH
                        ' The problem count returned in datadirfiledelete decides below whether
                        ' the source is copied unchanged or passed to MicrCorrection.
                        errorcode = CInt(x9qobj.TestExchangeReadyEx(cl_T_CommandLineFile, TestToleranceMask, testoptions, IQAoptions, datadirfiledelete, CheckCorrectedFile, itemCount))
                        ' 132, 138, 150 and 151 are accepted here like 0. They are the same codes
                        ' TestFile treats as passing when the problem count is 0.
                        If errorcode = 0 Or errorcode = 132 Or errorcode = 138 Or errorcode = 150 Or errorcode = 151 Then
                            T_TIFFFilePath = x9qobj.PickFile + ".txt"

                            ' The old list is deleted first because
                            ' My.Computer.FileSystem.CopyFile without an overwrite argument throws
                            ' when the target exists. The path is the pick file with ".txt" added,
                            ' e.g. "C:\work\day1.x9.lst.txt".
                            If File.Exists(T_TIFFFilePath) Then
                                Try
                                    File.Delete(T_TIFFFilePath)
                                Catch
                                    ' A file error sets 24, but the steps below still run, and a
                                    ' later assignment can replace it.
                                    errorcode = 24
                                End Try
                            End If
                            ' The problem list is copied only when the test counted problems. With
                            ' a count of 0, no ".txt" list is created.
                            If datadirfiledelete > 0 Then
                                Try
                                    My.Computer.FileSystem.CopyFile(x9qobj.PickFile, T_TIFFFilePath)
                                Catch ex As Exception
                                    errorcode = 24
                                End Try
                            End If
                            ' Removed so the CopyFile below, which does not overwrite, can create
                            ' the destination.
                            If File.Exists(cl_T_DestinationFile) Then
                                Try
                                    System.IO.File.Delete(cl_T_DestinationFile)
                                Catch
                                    errorcode = 24
                                End Try
                            End If
                            x9qobj.DestinationFile = cl_T_DestinationFile
                            ' With no problems counted, the source is copied unchanged to the
                            ' destination. Otherwise MicrCorrection is given the problem list
                            ' copied above.
                            If datadirfiledelete = 0 Then
                                Try
                                    My.Computer.FileSystem.CopyFile(cl_T_CommandLineFile, cl_T_DestinationFile)
                                Catch ex As Exception
                                    errorcode = 24
                                End Try
                            Else
                                ' The source file and the copied problem list are passed. This
                                ' replaces any 24 set by the file steps above with the library's
                                ' own result.
                                errorcode = CInt(x9qobj.MicrCorrection(cl_T_CommandLineFile, T_TIFFFilePath))
                            End If
                            ' Codes in this branch are never negated, so any nonzero code reaches
                            ' the final block as a positive value. That includes the 132, 138, 150
                            ' and 151 accepted here. It is logged as "Returned with error" and
                            ' becomes the exit code.
                            If errorcode = 0 Or errorcode = 132 Or errorcode = 138 Or errorcode = 150 Or errorcode = 151 Then
                                ' If a file step left 24 here, the branch is skipped and
                                ' T_Response keeps "Completed successfully.". The final block then
                                ' replaces it with "Returned with error = 24", and 24 becomes the
                                ' exit code.
                                T_Response = "Pass - "
                                T_Response += "CorrectMICR Report" + vbCrLf
                                T_Response += CheckCorrectedFile
                            End If
                        ElseIf errorcode = 24 Then
                            ' This 24 comes from TestExchangeReadyEx, not from the file steps
                            ' above, and is negated like the other failures.
                            T_Response = Format(errorcode, "g")
                            T_Response = "Fail - I/O or file format error = " + T_Response
                            T_Response += Format(datadirfiledelete, "g")
                            T_Response += "CorrectMICR Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            errorcode = -errorcode
                        Else
                            T_Response = Format(errorcode, "g")
                            T_Response = "Fail - Returned with error = " + T_Response + " and Problem Count = "
                            T_Response += Format(datadirfiledelete, "g")
                            T_Response += "CorrectMICR Report" + vbCrLf
                            T_Response += CheckCorrectedFile
                            errorcode = -errorcode
                        End If
                        Dim targetFolder = cl_T_ResultsDir
                        Dim sourceFolder = cl_T_WorkingDir
                        Dim filename = System.IO.Path.GetFileName(cl_T_CommandLineFile)

                        Dim sourcepath = cl_T_WorkingDir + "\" + Path.GetFileNameWithoutExtension(filename) + ".log"
                        Dim targetpath = cl_T_ResultsDir + "\" + System.IO.Path.GetFileName(filename) + ".log"
                        Try
                            File.Copy(sourcepath, targetpath, True)
                        Catch ex As Exception
                            T_Response = "There was a problem copying the log file to the results directory " + vbCrLf
                            VBG.logMessage(T_Response)
                            T_Response = "Source: " + sourcepath + " Destination: " + targetpath + vbCrLf
                            VBG.logMessage(T_Response)

                        End Try

                    Case "Clean"
                        errorcode = 0
                        ' The working folder is always cleaned first. Its count is added to the
                        ' results count below.
                        Dim WorkingdeleteCount As Integer = cleanageddata(cl_T_WorkingDir)
                        cl_T_Extract_Path = cl_T_ResultsDir
                        ' A destination argument redirects the results clean to that file's
                        ' folder.
                        If cl_T_DestinationFile.Length > 0 Then
                            ' Example: destination "C:\old\x.x9" makes the second clean run on
                            ' "C:\old" instead of the results folder.
                            cl_T_Extract_Path = Path.GetDirectoryName(cl_T_DestinationFile)
                        End If
                        Dim ResultsdeleteCount As Integer = cleanageddata(cl_T_Extract_Path)
                        errorcode = WorkingdeleteCount + ResultsdeleteCount
                        ' The count is capped at 999 and offset by 4000, so any deletions give
                        ' exit codes 4001 to 4999 and none gives 0. Example: 12 files and 3
                        ' folders give 4015, and 1500 items give 4999.
                        If errorcode > 999 Then
                            errorcode = 999
                        End If
                        If errorcode > 0 Then
                            errorcode = errorcode + 4000
                        End If

                    Case "CleanWorking"
                        ' Example: 3 deletions give exit code 4003 and the log line "Returned with
                        ' delete count = 3". No deletions give 0 and "Completed successfully.".
                        errorcode = cleanageddata(cl_T_WorkingDir)
                        If errorcode > 999 Then
                            errorcode = 999
                        End If
                        If errorcode > 0 Then
                            errorcode = errorcode + 4000
                        End If
                    Case "CleanResults"
                        cl_T_Extract_Path = cl_T_ResultsDir
                        If cl_T_DestinationFile.Length > 0 Then
                            cl_T_Extract_Path = Path.GetDirectoryName(cl_T_DestinationFile)
                        End If
                        errorcode = cleanageddata(cl_T_Extract_Path)
                        If errorcode > 999 Then
                            errorcode = 999
                        End If
                        If errorcode > 0 Then
                            errorcode = errorcode + 4000
                        End If

                    ' Unknown names get 5000. The final block replaces this message with "Returned
                    ' with error = 5000".
                    Case Else
                        T_Response = "Unknown X9Qualifier command line function."
                        errorcode = (5000)

                End Select

            Catch ex As Exception
                ' MessageBox.Show waits for the user to close the dialog, so the process does not
                ' exit until then. The final block then replaces this text with "Returned with
                ' error = 5000".
                T_Response = "Exception error during X9Qualifier function: " & cl_T_CommandLineFunction
                MessageBox.Show(T_Response, "X9Qualifier Command Line Error")
                errorcode = (5000)
            End Try

            ' Exit-code bands: 4001 to 4999 is a clean delete count. Other positive values are
            ' this method's own codes, or library codes from GetVersion or CorrectMICR. Negative
            ' values are library failures whose report is already in T_Response. Only positive
            ' codes replace T_Response. Negative ones keep their report text and are flipped back
            ' to positive for the exit code.
            If errorcode > 4000 And errorcode < 5000 Then
                ' Example: 4015 gives "Returned with delete count = 15". A GetVersion or
                ' CorrectMICR library code that falls between 4001 and 4999 would be reported the
                ' same way.
                T_Response = String.Format("Returned with delete count = {0}", errorcode - 4000)
            ElseIf errorcode > 0 Then
                T_Response = String.Format("Returned with error = {0}", errorcode)
            ElseIf errorcode < 0 Then
                errorcode = -errorcode
            End If
            ' This is the only log line that states the result. On the GUI path it is never
            ' reached.
            VBG.logMessage(T_Response)

        Catch ex As Exception
            VBG.logMessage("Inernal error. " + ex.Message)
            errorcode = (5000)
        End Try
        ' Reached on every path except the GUI hand-over, whose Return leaves the method before
        ' this line.
        System.Environment.Exit(errorcode)
    End Sub
    ''' <summary>
    ''' Copies the loaded settings into the fields. Yes/No flags are true only for the exact text
    ''' "Yes"; anything else, including empty, is false. Always returns True.
    ''' </summary>
    Function F_TransferIniSettingsToCLM() As Boolean
        cl_T_FileName = FIO.s_FileName
        cl_T_AuxFileName = FIO.s_AuxFileName
        ' The settings working directory becomes cl_T_SourceDir, which later serves as the working
        ' folder when -w is absent.
        cl_T_SourceDir = FIO.s_WorkingDirectory
        ' This fills the field that F_RunCommandLineMode reads through Me because of its
        ' same-named local.
        cl_T_ResultsDir = FIO.s_ResultsDirectory
        cl_T_DestinationFileName = FIO.s_DestinationFile
        cl_T_DestinationConvertToUCD = FIO.s_DestinationConvertToUCD
        cl_T_SourceConvertToUCD = FIO.s_SourceConvertToUCD
        cl_T_ReportFileName = FIO.s_ReportFile
        cl_T_PickFileName = FIO.s_PickFile

        cl_T_ReturnCodeData = FIO.s_ReturnCodeData
        cl_T_SourceRec61Version = FIO.s_SourceRec61Version
        cl_T_DestRec61Version = FIO.s_DestRec61Version
        cl_T_SourceRec68Version = FIO.s_SourceRec68Version
        cl_T_DestRec68Version = FIO.s_DestRec68Version

        cl_C_Encoding = FIO.s_Encoding
        cl_C_ByteOrder = FIO.s_ByteOrder
        cl_C_OpTypeEncoding = FIO.s_OpTypeEncoding
        cl_C_OpTypeByteOrder = FIO.s_OpTypeByteOrder
        cl_C_TIFFByteOrder = FIO.s_TIFFByteOrder

        cl_T_RepairMaxImageSize = FIO.s_RepairMaxImageSize
        cl_T_RepairThreshold = FIO.s_RepairThreshold
        cl_T_DimMinWidth = FIO.s_DimMinWidth
        cl_T_DimMaxWidth = FIO.s_DimMaxWidth
        cl_T_DimMinHeight = FIO.s_DimMinHeight
        cl_T_DimMaxHeight = FIO.s_DimMaxHeight
        cl_T_PCDimMinWidth = FIO.s_PCDimMinWidth
        cl_T_PCDimMaxWidth = FIO.s_PCDimMaxWidth
        cl_T_PCDimMinHeight = FIO.s_PCDimMinHeight
        cl_T_PCDimMaxHeight = FIO.s_PCDimMaxHeight
        cl_T_DimMaxHeightDelta = FIO.s_DimMaxHeightDelta
        cl_T_DimMaxWidthDelta = FIO.s_DimMaxWidthDelta
        cl_T_CompMinFrontSize = FIO.s_CompMinFrontSize
        cl_T_CompMaxFrontSize = FIO.s_CompMaxFrontSize
        cl_T_CompMinBackSize = FIO.s_CompMinBackSize
        cl_T_CompMaxBackSize = FIO.s_CompMaxBackSize
        cl_T_DarkMinFront = FIO.s_DarkMinFront
        cl_T_DarkMaxFront = FIO.s_DarkMaxFront
        cl_T_DarkMinBack = FIO.s_DarkMinBack
        cl_T_DarkMaxBack = FIO.s_DarkMaxBack
        cl_T_ConfMinAuxOnUs = FIO.s_ConfMinAuxOnUs
        cl_T_ConfMinRoute = FIO.s_ConfMinRoute
        cl_T_ConfMinOnUs = FIO.s_ConfMinOnUs
        cl_T_ConfMinAmount = FIO.s_ConfMinAmount
        cl_T_MinMicrConfidence = FIO.s_MinMicrConfidence
        cl_T_MinRCCThreshold = FIO.s_MinRCCThreshold

        cl_T_FrontSkew = FIO.s_FrontSkew
        cl_T_BackSkew = FIO.s_BackSkew
        cl_T_FTCUpperLeft = FIO.s_FTCUpperLeft
        cl_T_FTCLowerLeft = FIO.s_FTCLowerLeft
        cl_T_FTCUpperRight = FIO.s_FTCUpperRight
        cl_T_FTCLowerRight = FIO.s_FTCLowerRight

        cl_T_BTCUpperLeft = FIO.s_BTCUpperLeft
        cl_T_BTCLowerLeft = FIO.s_BTCLowerLeft
        cl_T_BTCUpperRight = FIO.s_BTCUpperRight
        cl_T_BTCLowerRight = FIO.s_BTCLowerRight

        cl_T_FrontSpotWidth = FIO.s_FrontSpotWidth
        cl_T_FrontSpotHeight = FIO.s_FrontSpotHeight
        cl_T_FrontSpotDensity = FIO.s_FrontSpotDensity
        cl_T_BackSpotWidth = FIO.s_BackSpotWidth
        cl_T_BackSpotHeight = FIO.s_BackSpotHeight
        cl_T_BackSpotDensity = FIO.s_BackSpotDensity

        ' The comparison is exact and case-sensitive, so "yes" or "YES" gives False, the same as
        ' an empty or missing value.
        If FIO.s_DepositSlipAsPCSize = "Yes" Then
            cl_B_DepositSlipAsPCSize = True
        Else
            cl_B_DepositSlipAsPCSize = False
        End If

        If FIO.s_TestAllItems = "Yes" Then
            cl_B_TestAllItems = True
        Else
            cl_B_TestAllItems = False
        End If
        If FIO.s_TestMicrUpsideDown = "Yes" Then
            cl_B_TestMicrUpsideDown = True
        Else
            cl_B_TestMicrUpsideDown = False
        End If

        If FIO.s_OpValidEOFB = "Yes" Then
            cl_B_OpValidEOFB = True
        Else
            cl_B_OpValidEOFB = False
        End If

        If FIO.s_OpCompG4 = "Yes" Then
            cl_B_OpCompG4 = True
        Else
            cl_B_OpCompG4 = False
        End If

        If FIO.s_OpCompSize = "Yes" Then
            cl_B_OpCompSize = True
        Else
            cl_B_OpCompSize = False
        End If

        If FIO.s_OpDimensions = "Yes" Then
            cl_B_OpDimensions = True
        Else
            cl_B_OpDimensions = False
        End If

        If FIO.s_OpDecompression = "Yes" Then
            cl_B_OpDecompression = True
        Else
            cl_B_OpDecompression = False
        End If

        If FIO.s_OpDarkness = "Yes" Then
            cl_B_OpDarkness = True
        Else
            cl_B_OpDarkness = False
        End If

        If FIO.s_OpSpotNoise = "Yes" Then
            cl_B_OpSpotNoise = True
        Else
            cl_B_OpSpotNoise = False
        End If

        If FIO.s_OpImageSkew = "Yes" Then
            cl_B_OpImageSkew = True
        Else
            cl_B_OpImageSkew = False
        End If

        If FIO.s_OpCorners = "Yes" Then
            cl_B_OpCorners = True
        Else
            cl_B_OpCorners = False
        End If

        If FIO.s_OpMICRMismatch = "Yes" Then
            cl_B_OpMICRMismatch = True
        Else
            cl_B_OpMICRMismatch = False
        End If

        If FIO.s_OpIRDMicrMismatch = "Yes" Then
            cl_B_OpIRDMicrMismatch = True
        Else
            cl_B_OpIRDMicrMismatch = False
        End If

        If FIO.s_OpResolution = "Yes" Then
            cl_B_OpResolution = True
        Else
            cl_B_OpResolution = False
        End If

        If FIO.s_OpBW = "Yes" Then
            cl_B_OpBW = True
        Else
            cl_B_OpBW = False
        End If

        If FIO.s_OpMissingImage = "Yes" Then
            cl_B_OpMissingImage = True
        Else
            cl_B_OpMissingImage = False
        End If

        If FIO.s_OpNotTIFF = "Yes" Then
            cl_B_OpNotTIFF = True
        Else
            cl_B_OpNotTIFF = False
        End If

        If FIO.s_OpWrongDataType = "Yes" Then
            cl_B_OpWrongDataType = True
        Else
            cl_B_OpWrongDataType = False
        End If

        If FIO.s_OpDataMismatch = "Yes" Then
            cl_B_OpDataMismatch = True
        Else
            cl_B_OpDataMismatch = False
        End If

        If FIO.s_OpOrientation = "Yes" Then
            cl_B_OpOrientation = True
        Else
            cl_B_OpOrientation = False
        End If

        If FIO.s_OpMultipleStrips = "Yes" Then
            cl_B_OpMultipleStrips = True
        Else
            cl_B_OpMultipleStrips = False
        End If

        If FIO.s_OpX937Format = "Yes" Then
            cl_B_OpX937Format = True
        Else
            cl_B_OpX937Format = False
        End If

        If FIO.s_OpRes200dpi = "Yes" Then
            cl_B_OpRes200dpi = True
        Else
            cl_B_OpRes200dpi = False
        End If

        If FIO.s_OpFillOrder = "Yes" Then
            cl_B_OpFillOrder = True
        Else
            cl_B_OpFillOrder = False
        End If

        If FIO.s_OpPhotoInterp = "Yes" Then
            cl_B_OpPhotoInterp = True
        Else
            cl_B_OpPhotoInterp = False
        End If

        If FIO.s_OpEndianDir = "Yes" Then
            cl_B_OpEndianDir = True
        Else
            cl_B_OpEndianDir = False
        End If

        If FIO.s_OpMissingTags = "Yes" Then
            cl_B_OpMissingTags = True
        Else
            cl_B_OpMissingTags = False
        End If

        If FIO.s_OPTIFFOptions = "Yes" Then
            cl_B_OPTIFFOptions = True
        Else
            cl_B_OPTIFFOptions = False
        End If

        If FIO.s_OpSubFile = "Yes" Then
            cl_B_OpSubFile = True
        Else
            cl_B_OpSubFile = False
        End If

        If FIO.s_OpPrivateTags = "Yes" Then
            cl_B_OpPrivateTags = True
        Else
            cl_B_OpPrivateTags = False
        End If

        If FIO.s_OpPrintReady = "Yes" Then
            cl_B_OpPrintReady = True
        Else
            cl_B_OpPrintReady = False
        End If

        If FIO.s_OpBalance = "Yes" Then
            cl_B_OpBalance = True
        Else
            cl_B_OpBalance = False
        End If

        If FIO.s_OpType = "Yes" Then
            cl_B_OpType = True
        Else
            cl_B_OpType = False
        End If

        If FIO.s_OpBadChars = "Yes" Then
            cl_B_OpBadChars = True
        Else
            cl_B_OpBadChars = False
        End If

        If FIO.s_CB_OpenAnalysis = "Yes" Then
            cl_CB_OpenAnalysis = True
        Else
            cl_CB_OpenAnalysis = False
        End If

        ' These three values are copied for completeness and are not read by the command-line
        ' functions in this class.
        cl_T_TIFFCorrectorSource = FIO.s_T_TIFFCorrectorSource
        cl_T_TIFFCorrectorDest = FIO.s_T_TIFFCorrectorDest
        cl_C_AnalyzerICLFormat = FIO.s_C_AnalyzerICLFormat

        If FIO.s_ConvertImages = "Yes" Then
            cl_B_ConvertImages = True
        Else
            cl_B_ConvertImages = False
        End If

        If FIO.s_RepairImages = "Yes" Then
            cl_B_RepairImages = True
        Else
            cl_B_RepairImages = False
        End If

        If FIO.s_TIFFCorrectSingleFile = "Yes" Then
            cl_B_TIFFCorrectSingleFile = True
        Else
            cl_B_TIFFCorrectSingleFile = False
        End If

        If FIO.s_TIFFCorrectRepairImages = "Yes" Then
            cl_B_TIFFCorrectRepairImages = True
        Else
            cl_B_TIFFCorrectRepairImages = False
        End If

        If FIO.s_ConvertNonABAtoCredit = "Yes" Then
            cl_B_ConvertNonABAtoCredit = True
        Else
            cl_B_ConvertNonABAtoCredit = False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Deletes top-level files and folders in appdatapath older than seven days and returns how
    ''' many were removed. A missing folder returns 0. Items that cannot be deleted are skipped
    ''' without error and not counted.
    ''' </summary>
    Function cleanageddata(ByVal appdatapath As String) As Integer
        Dim totaldeleted As Integer
        Dim deletedcount As Integer
        Dim deleteddirectories As Integer
        Dim aSpan As TimeSpan
        totaldeleted = 0
        deletedcount = 0
        deleteddirectories = 0
        ' An empty or Nothing path also fails this check, so cleaning a folder that was never set
        ' returns 0 without error.
        If Not (Directory.Exists(appdatapath)) Then
            Return totaldeleted
        End If
        ' Only the top level is scanned. Files inside subfolders go only with their folder below.
        For Each appdatafile As String In My.Computer.FileSystem.GetFiles(appdatapath, FileIO.SearchOption.SearchTopLevelOnly, "*.", "*.*")
            ' FileDateTime gives the time the file was last written.
            aSpan = Now - FileDateTime(appdatafile)
            ' TimeSpan.Days counts whole days only, so an item must be at least 8 full days old.
            ' Seven days and 23 hours gives 7 and is kept.
            If aSpan.Days > 7 Then
                Try
                    File.Delete(appdatafile)
                    ' The count grows only after a successful delete. A locked or read-only file
                    ' stays, is not counted, and is tried again on the next clean.
                    deletedcount += 1
                Catch ex As Exception
                End Try
            End If
        Next

        For Each appdatadirectory As String In My.Computer.FileSystem.GetDirectories(appdatapath, FileIO.SearchOption.SearchTopLevelOnly, "*.",
        "*.*")
            ' Folders are aged by last access time, not write time. A folder accessed within the
            ' week is kept even if its contents are older. A deleted folder takes all its contents
            ' with it, whatever their age.
            aSpan = Now - Directory.GetLastAccessTime(appdatadirectory)
            If aSpan.Days > 7 Then
                Try
                    ' The True argument deletes the folder with everything inside it. If the
                    ' delete fails part-way, some contents may already be gone, yet the folder is
                    ' not counted.
                    Directory.Delete(appdatadirectory, True)
                    deleteddirectories += 1
                Catch ex As Exception
                End Try
            End If
        Next
        ' Files and folders count equally. Example: 12 files and 3 folders return 15, which the
        ' Clean functions turn into 4015.
        totaldeleted = deletedcount + deleteddirectories
        Return totaldeleted
    End Function

End Class
