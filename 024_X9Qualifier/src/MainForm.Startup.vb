' Starts the application and builds the main window's state before it appears. Main enables visual
' styles, applies theme properties and runs a new MainForm. The constructor sets up the per-user
' data folder and reads license state through x9qobj, refreshing it first from distributed folders
' if that is enabled. It then handles the first command-line argument: it shows help and exits,
' hands off to command-line mode, or loads settings and logs a GUI start, with "x" dropping the
' license flags and "s" turning on debug mode. Last, it loads settings into the controls, shows
' the splash window and limits options for unlicensed use. VBG is one shared instance, handed to
' FIO, CLM and XMLPDF, so settings and modes set through any of them are seen by all.
Imports System.Diagnostics.Process
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.IO

Imports MelsaRia.Tools.Extensions
Imports MelsaRia.X9Lib
Imports x9core.X9.vbax9globals
Imports x9core.X9

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Public g_strAppName As String = "X9 Qualifier"
    Public g_strVersionNumber As String = Application.ProductVersion.TrimVersion()
    Public g_strEditionStyle As String = "Basic Edition"
    Public g_DataDirty As Boolean = False
    Public g_FileName As String = ""
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds five names, indices 0 to 4.
    ''' </summary>
    Public g_strInputFilenames(4) As String

    Public x9qobj As New X9qLib
    ''' <summary>
    ''' Field initializers run before the constructor body, so VBG, FIO, CLM and XMLPDF already
    ''' exist and share this one VBG when New starts.
    ''' </summary>
    Dim VBG As New vbax9globals
    Dim FIO As New VBAX9FileIO(VBG)
    Dim CLM As New CommandLineMode(x9qobj, VBG, FIO)
    Dim XMLPDF As New XMLtoPDF(VBG)

    Public g_nSaveINIFlag As Integer = 0

    Public g_nActiveOperation As Integer = 0
    Public g_nAbortApplication As Integer = 0

    Public g_nActiveQualifierResult As Integer = 0
    Public g_nActiveCorrectorResult As Integer = 0
    Public g_nActiveCorrectTIFFResult As Integer = 0
    Public g_nActiveConversionResult As Integer = 0
    Public g_nActiveAnalysisResult As Integer = 0
    Public g_nLastNonConformingCount As Integer = 0
    Public g_nCorrectorDeletedItemResult As Integer = 0
    Public g_strCorrectorDeletedItemFilename As String = ""

    Public g_nActiveLicenseFlag As Integer = 0
    Public g_nAMPLibLicenseFlag As Integer = 0

    Public g_nActiveHelpEnable As Integer = 1

    Public E13BLicenseBit As Integer = 1
    Public ServerLicenseBit As Integer = 2
    Public Speed3LicenseBit As Integer = 16
    ''' <summary>
    ''' Several feature bits reuse TTP_ constants from x9core rather than literals, so their values
    ''' follow those constants.
    ''' </summary>
    Public Speed4LicenseBit As Integer = TTP_DATATYPE
    Public Speed5LicenseBit As Integer = TTP_MISSMATCH
    Public ImageRepairLicenseBit As Integer = TTP_SUBFILE
    Public MICRVerifyLicenseBit As Integer = 256
    Public FieldParseLicenseBit As Integer = 1024
    Public AMPLibLicenseBit As Integer = TTP_BW
    Public X9TIFFQualifierLicenseBit As Integer = TTP_DECOMPSUCCESS

    Public g_nAMPLicenseBits As UInteger = 0
    Public g_strAX9LibLicenseAvailability As String = ""
    Public g_strAMPLibLicenseAvailability As String = ""

    Public g_ofdSelectSourceDialog As New OpenFileDialog
    Public g_sfdSelectCorrectorDialog As New SaveFileDialog
    Public g_sfdSelectCorrectorMicrDialog As New SaveFileDialog

    Public g_nINIDirectory As String = "c:\Program Files\melsaria\X9Qualifier\bin"
    Public g_nINIFilename As String = ""
    Public g_SavePresetDialog As New SaveFileDialog
    Public g_LoadPresetDialog As New OpenFileDialog

    Public g_ofdTIFFCorrectSelectSource As New OpenFileDialog
    Public g_sfdTIFFCorrectSelectDest As New SaveFileDialog
    Public g_fbdTIFFCorrectSelectSourceDir As New FolderBrowserDialog
    Public g_fbdTIFFCorrectSelectDestDir As New FolderBrowserDialog

    Public g_nUCDAnalysis_UseCommandLine As Integer = 0

    ''' <summary>
    ''' Windows Forms and its common file dialogs need a single-threaded apartment on the UI thread.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        ' uxtheme is a Windows library; elsewhere the default theme stays.
        Try
            SetThemeAppProperties(CType(-8, ThemeAppProperties))
        Catch ex As DllNotFoundException
        End Try
        Application.Run(New MainForm())
    End Sub

    Sub New()
        Dim FreeDialog As New FreeVersionDialog
        Dim SplashWindow As New SplashDialog
        Dim LicenseCode As String = ""
        Dim nProductCode As Integer = 0
        Dim nProductOption As Integer = 0
        Dim strProductOption As String = ""
        Dim nStatus As X9Result

        Dim strProgName As String
        Dim outputString As String
        Dim nCommaPos As Integer
        ' Element 0 is the program path; nCommaPos gets the index of its last backslash, or -1 if
        ' there is none.
        strProgName = Environment.GetCommandLineArgs.GetValue(0)
        nCommaPos = strProgName.LastIndexOf("\")

        ' GUIMode stays 0 through startup; command-line mode can change it, and it is set to 1
        ' only once the GUI path is taken.
        g_nSaveINIFlag = 1
        VBG.g_GUIMode = 0
        VBG.g_DebugMode = 0

        ' The data folder is a MelsaRia\X9Qualifier subfolder of the user's roaming application
        ' data.
        VBG.g_originalDir = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        VBG.g_originalDir &= "\MelsaRia\X9Qualifier"

        If VBG.g_originalDir = "" Then
            If nCommaPos > 0 Then
                VBG.g_originalDir = strProgName.Substring(0, nCommaPos + 1)
            Else
                VBG.g_originalDir = ""
            End If
        End If

        If VBG.g_originalDir = "" Then
            VBG.g_originalDir = System.IO.Directory.GetCurrentDirectory
        End If

        ' CreateDirectory also creates any missing parent folders.
        If Not Directory.Exists(VBG.g_originalDir) Then
            Directory.CreateDirectory(VBG.g_originalDir)
        End If

        VBG.g_ax9workingDir = ""
        VBG.g_ax9resultsDir = ""
        VBG.g_AlternateINI = ""

        g_nActiveLicenseFlag = 0
        g_nAMPLibLicenseFlag = 0

        'If hot folder is set, use that to read the license.
        Dim MMA As New MelsaRia.Tools.Forms.DistributedSettings
        ' Distributed settings are loaded first so that, when enabled, the license is refreshed
        ' from the primary and secondary folders before GetLicenseEx reads it.
        MMA.Load()
        If MMA.DistributedEnabled Then
            x9qobj.RefreshLicense(MMA.PrimaryFolder, MMA.SecondaryFolder)
        End If

        'Call GetLicense to pull the active license.
        Dim ActiveProductCode As New Integer
        Dim ActiveProductEndDate As New Integer
        ' Any exception is ignored and startup goes on with whatever the flags then hold, 0 from
        ' above unless the call set them.
        Try
            x9qobj.GetLicenseEx(LicenseCode, g_nActiveLicenseFlag, g_nAMPLibLicenseFlag, g_nAMPLicenseBits, ActiveProductCode, ActiveProductEndDate)
        Catch
        End Try

        nProductCode = LicProductCode.X9Qualifier
        nProductOption = LicAvailability.NotAvailable
        strProductOption = ""
        nStatus = x9qobj.GetLicenseAvailability(nProductCode, nProductOption, strProductOption)
        ' VB's And does not short-circuit, so all three tests run; the text is kept only when the
        ' status is 0, an availability is reported and the string is not empty.
        If nStatus = 0 And nProductOption <> LicAvailability.NotAvailable And strProductOption.Length > 0 Then
            g_strAX9LibLicenseAvailability = strProductOption
        Else
            g_strAX9LibLicenseAvailability = ""
        End If

        GetAMPLibLicenses()


        nProductCode = LicProductCode.AMPLib
        nProductOption = LicAvailability.NotAvailable
        strProductOption = ""
        nStatus = x9qobj.GetLicenseAvailability(nProductCode, nProductOption, strProductOption)
        If nStatus = 0 And nProductOption <> LicAvailability.NotAvailable And strProductOption.Length > 0 Then
            g_strAMPLibLicenseAvailability = strProductOption
        Else
            g_strAMPLibLicenseAvailability = ""
        End If

        InitializeComponent()
        XMLPDF.EnableXmlPdfLicense()

        x9qobj.LogFile = ""

        ' A length above 1 means at least one argument was given after the program path.
        If Environment.GetCommandLineArgs.Length() > 1 Then 'if user enters command line arguments,
            outputString = Environment.GetCommandLineArgs.GetValue(1)
            '
            If outputString = "?" Or outputString = "/?" Or outputString = "-?" Or outputString = "help" Then
                MessageBox.Show("Syntax:" &
                                vbCrLf & "(<> denotes required parameters, [] denotes optional parameters)" &
                                vbCrLf &
                                vbCrLf & "X9Qualifier <""help"" or ""?"" or ""/?"" or ""-?"">" &
                                vbCrLf & " or " &
                                vbCrLf & "X9Qualifier <function name> [source file [destination file]] [options]" &
                                vbCrLf &
                                vbCrLf & "Examples:" &
                                vbCrLf & "X9Qualifier help" &
                                vbCrLf & "X9Qualifier TestFile New937.dat" &
                                vbCrLf & "X9Qualifier TestFile New937.dat -i c:\custompreset.ini" &
                                vbCrLf & "X9Qualifier " & g_strVersionNumber & vbCrLf &
                                "Copyright (c) 2008-2015 Example Imaging, Inc." & vbCrLf &
                                "www.example-imaging.example", g_strAppName & " " & g_strVersionNumber & " Command Line Help")
                ' The process ends here with code 0, before any settings are loaded or any window
                ' is shown.
                Environment.Exit(0)
            End If
            '
            If outputString <> "x" And outputString <> "s" Then
                CLM.F_RunCommandLineMode()
                '
                If VBG.g_GUIMode = 0 Then
                    Environment.Exit(CustomErrors.SuccessAndExitApp)
                End If
            ElseIf outputString = "x" Then
                'Executing with "X" option - GUI demo operation
                If FIO.F_LoadSettings() = False Then
                    Environment.Exit(CustomErrors.SuccessAndExitApp)
                End If

                Dim toDay As Date = Today
                Dim tNow As Date = TimeOfDay
                Dim msgString As String
                ' A timestamp line such as "[<short date> <long time>]  " is logged on its own
                ' before the start message.
                msgString = "[" & toDay.ToShortDateString & " " & tNow.ToLongTimeString & "]  "

                VBG.logMessage(msgString)
                If g_nActiveLicenseFlag = 1 Then
                    msgString = "No command line options - entering GUI demo operation of licensed version " & g_strVersionNumber & "."
                Else
                    msgString = "No command line options - entering GUI demo operation of free version " & g_strVersionNumber & "."
                End If
                VBG.logMessage(msgString)

                ' Clearing both flags after logging means the rest of startup treats this run as
                ' unlicensed: the free preset, the free-version dialog and the MICR option checks
                ' all see 0.
                g_nActiveLicenseFlag = 0
                g_nAMPLibLicenseFlag = 0

            ElseIf outputString = "s" Then
                'Executing with "S" option - set debug mode to 1.
                If FIO.F_LoadSettings() = False Then
                    Environment.Exit(CustomErrors.SuccessAndExitApp)
                End If

                Dim toDay As Date = Today
                Dim tNow As Date = TimeOfDay
                Dim msgString As String
                msgString = "[" & toDay.ToShortDateString & " " & tNow.ToLongTimeString & "]  "
                VBG.logMessage(msgString)

                ' Debug mode is the only state the "s" path sets beyond what the plain GUI path
                ' does.
                VBG.g_DebugMode = 1
                If g_nActiveLicenseFlag = 1 Then
                    msgString = "No command line options - entering expanded GUI operation of licensed version " & g_strVersionNumber & "."
                Else
                    msgString = "No command line options - entering expanded GUI operation of free version " & g_strVersionNumber & "."
                End If
                VBG.logMessage(msgString)
            End If

        Else       'if no command line inputs,
            If FIO.F_LoadSettings() = False Then
                Environment.Exit(CustomErrors.SuccessAndExitApp)
            End If

            Dim toDay As Date = Today
            Dim tNow As Date = TimeOfDay
            Dim msgString As String
            msgString = "[" & toDay.ToShortDateString & " " & tNow.ToLongTimeString & "]  "
            VBG.logMessage(msgString)
            If g_nActiveLicenseFlag = 1 Then
                msgString = "No command line options - entering GUI operation of licensed version " & g_strVersionNumber & "."
            Else
                msgString = "No command line options - entering GUI operation of free version " & g_strVersionNumber & "."
            End If
            VBG.logMessage(msgString)

        End If

        Application.EnableVisualStyles()
        ' GUIMode is switched to 1 before the settings are copied into the controls.
        VBG.g_GUIMode = 1
        F_LoadSettingsToGUI()
        ' The splash is shown, held by WaitUpTo30Seconds(3), then hidden and disposed, since it is
        ' not used again.
        SplashWindow.Show()
        WaitUpTo30Seconds(3)
        SplashWindow.Hide()
        SplashWindow.Dispose()

        If g_nActiveLicenseFlag = 0 Then  'If no license, then display the free version dialog box
            'Define options for the free version
            PresetX9_181_IQA()
            B_OpCompSize.Checked = False
            B_OpDimensions.Checked = False
            B_OpDecompression.Checked = False
            B_OpImageDarkness.Checked = False
            B_OpSpotNoise.Checked = False
            B_OpImageSkew.Checked = False
            B_OpCorners.Checked = False
            B_OpMICRMismatch.Checked = False
            B_OpIRDMicrMismatch.Checked = False
        End If

        If g_nActiveLicenseFlag = 0 Then  'Display free version info.
            ' The main form is shown before the modal dialog so that it is visible behind it.
            MyBase.Show()
            outputString = "License: " & g_strAX9LibLicenseAvailability
            FreeDialog.LMText.Text = outputString
            FreeDialog.ShowDialog()
        End If

        ' The MICR mismatch options are enabled only when both the AMPLib flag matches and a
        ' license is active; with a matching AMPLib flag but no license, they keep their designer
        ' state.
        If g_nAMPLibLicenseFlag = LicAMPLibrary.AMPLib Then
            If g_nActiveLicenseFlag > 0 Then
                B_OpMICRMismatch.Enabled = True 'allowed for licensed users
                B_OpIRDMicrMismatch.Enabled = True 'allowed for licensed users
            End If
        Else
            B_OpMICRMismatch.Enabled = False 'gray out, don't allow to be checked by free users
            B_OpIRDMicrMismatch.Enabled = False 'gray out, don't allow to be checked by free users
        End If
        ' Debug logging always starts off in the menu, whatever debug mode was set above.
        MenuEnableDebugLog.Checked = False
        MenuDisableDebugLog.Checked = True

    End Sub


End Class
