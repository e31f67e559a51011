' Handles the main form's buttons and menus for choosing viewer programs, opening help, starting
' the license manager, setting up the form at load, and loading or saving custom preset (.QPR)
' files. Viewer paths are kept in shared VBG fields, and g_nINIFilename with g_nINIDirectory
' remember the last preset file for the next dialog. Preset files pass through
' FIO.F_LoadSettingsFile or FIO.F_SaveSettingsFile together with the form's GUI sync routines, and
' g_PresetsList keeps the recent list. MainForm_Load must run before any preset handler, because
' it creates g_PresetsList, whose LoadPresetsFile event routes back into LoadPresets. Progress
' text is built on a short-lived worker thread and then shown in T_QualifierStatus.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Threading
Imports ibex20
Imports MelsaRia.X9Lib

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' The chosen program becomes the X9 viewer path in VBG only when the dialog returns OK; on
    ''' Cancel the previous path is kept.
    ''' </summary>
    Private Sub B_X9ViewerBrowse_Click(sender As Object, e As EventArgs)
        Dim OFD As New OpenFileDialog()
        Dim OFDResult As DialogResult

        Try

            OFDResult = OFD.ShowDialog()
            If (OFDResult = System.Windows.Forms.DialogResult.OK) Then
                VBG.g_strX9Viewer = OFD.FileName
            End If

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the X9 viewer button, but it sets the XML viewer path.
    ''' </summary>
    Private Sub B_XMLViewerBrowse_Click(sender As Object, e As EventArgs)
        Dim OFD As New OpenFileDialog()
        Dim OFDResult As DialogResult

        Try

            OFDResult = OFD.ShowDialog()
            If (OFDResult = System.Windows.Forms.DialogResult.OK) Then
                VBG.g_strXMLViewer = OFD.FileName
            End If

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern again, but it sets the text viewer path.
    ''' </summary>
    Private Sub B_txtViewerBrowse_Click(sender As Object, e As EventArgs)
        Dim OFD As New OpenFileDialog()
        Dim OFDResult As DialogResult

        Try

            OFDResult = OFD.ShowDialog()
            If (OFDResult = System.Windows.Forms.DialogResult.OK) Then
                VBG.g_strTextViewer = OFD.FileName
            End If

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the X9 viewer path from the registry's open command for X9.37 image files, or from a
    ''' fixed install location when that key is absent, and resets the XML and text viewers to fixed
    ''' programs.
    ''' </summary>
    Private Sub B_ViewerRestoreDefaults_Click(sender As Object, e As EventArgs)
        Dim FirstFields() As String
        Dim x9ViewerReg As Microsoft.Win32.RegistryKey = Nothing
        Dim x9ViewerDirectory As String = ""
        Try

            ' Attempt to read registry key that has installation directory of X9Viewer.
            Try
                ' The key is opened read-only. A missing key returns Nothing rather than throwing,
                ' and the check below handles that case.
                x9ViewerReg = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("X9.37 Image Files\shell\open\command\", False)
            Catch excep As Exception
                MsgBox("X9Viewer install directory registry access failed.")
            End Try

            If x9ViewerReg Is Nothing Then

                ' If registry key is missing, use the default install location.
                If IntPtr.Size = 8 Then
                    ' A 64-bit process uses a fixed C: path. A 32-bit process uses the Program
                    ' Files folder that the system reports for it.
                    VBG.g_strX9Viewer = "c:\Program Files\MelsaRia\x9viewer\x9viewer.exe"
                Else
                    VBG.g_strX9Viewer = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\MelsaRia\x9viewer\x9viewer.exe"
                End If
            Else
                ' Registry key was able to be read, so get the value.
                Try
                    ' The empty name reads the key's default value. If this read fails, the string
                    ' stays empty, the split yields a single field, and the current viewer path is
                    ' kept.
                    x9ViewerDirectory = CType(x9ViewerReg.GetValue(""), String)
                Catch excep As Exception
                    MsgBox("X9Viewer install directory registry key access failed.")
                End Try
                ' The key is closed as soon as its value has been read, before any parsing.
                x9ViewerReg.Close()

                ' Example: "C:\Program Files\MelsaRia\x9Viewer.exe" "%1"
                FirstFields = Split(x9ViewerDirectory, """")

                ' Splitting the example on quote marks gives "", the exe path, " ", "%1" and "",
                ' so field 1 is the path. An unquoted command has no field 1, and the current path
                ' is kept.
                If UBound(FirstFields) >= 1 Then
                    VBG.g_strX9Viewer = FirstFields(1)
                End If
            End If

            VBG.g_strXMLViewer = "c:\program files\Internet Explorer\iexplore.exe"
            VBG.g_strTextViewer = "notepad.exe"

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Both the button and the menu item route to SelectSourceFile. Any exception is reported in a
    ''' message box instead of escaping the event.
    ''' </summary>
    Private Sub SourceFile_Click(sender As Object, e As EventArgs) Handles SourceFile.Click, MenuSourceFile.Click
        Try

            SelectSourceFile()

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only the menu item is wired here; DestinationCorrectFile_Click below calls the same routine.
    ''' </summary>
    Private Sub DestinationFile_Click(sender As Object, e As EventArgs) Handles MenuDestFile.Click
        Try

            SelectDestinationFile()

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The help file is expected next to the executable as X9Qualifier.chm. The HelpProvider only
    ''' holds that path string for the ShowHelp call.
    ''' </summary>
    Private Sub MenuHelpContents_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles MenuHelpContents.Click
        Dim hProvider As HelpProvider
        Dim strExecutingDirectory As String
        hProvider = New HelpProvider

        Try

            strExecutingDirectory = Application.StartupPath.ToString()
            hProvider.HelpNamespace = strExecutingDirectory + "\X9Qualifier.chm"
            Help.ShowHelp(Me, hProvider.HelpNamespace, HelpNavigator.TableOfContents)

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
        Exit Sub
    End Sub

    Private Sub MenuHelpIndex_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles MenuHelpIndex.Click
        Dim hProvider As HelpProvider
        Dim strExecutingDirectory As String
        hProvider = New HelpProvider

        Try

            strExecutingDirectory = Application.StartupPath.ToString()
            hProvider.HelpNamespace = strExecutingDirectory + "\X9Qualifier.chm"
            Help.ShowHelp(Me, hProvider.HelpNamespace, HelpNavigator.Index)

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the same help file as the two handlers above. With HelpNavigator.Find and an empty
    ''' parameter, it opens on the search page.
    ''' </summary>
    Private Sub MenuHelpSearch_Click(eventSender As System.Object, eventArgs As System.EventArgs)
        Dim hProvider As HelpProvider
        Dim strExecutingDirectory As String
        hProvider = New HelpProvider

        Try

            strExecutingDirectory = Application.StartupPath.ToString()
            hProvider.HelpNamespace = strExecutingDirectory + "\X9Qualifier.chm"
            Help.ShowHelp(Me, hProvider.HelpNamespace, HelpNavigator.Find, "")

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

#Region "Progress Dialog"

    ''' <summary>
    ''' Runs on the worker thread created by StartDisplayThread. It reads the shared item counts and
    ''' leaves the finished status line in szFinal for the caller.
    ''' </summary>
    Sub DisplayProgress()

        ' A zero total would mean dividing by zero, so it shows 0 percent instead. For 25 of 200
        ' items, the ratio is 0.125, and the percent format multiplies it by 100 to show 12.5.
        If (nGlobalTotalItems > 0) Then
            dblPercentComplete = nGlobalCurrentItem / nGlobalTotalItems
        Else
            dblPercentComplete = 0.0
        End If

        ' The # placeholders print the count in place of the digits, and the text around them is
        ' kept literally.
        szCurrentItem = Format(nGlobalCurrentItem, "Processing item ###### of ")
        szTotalItems = Format(nGlobalTotalItems, "###### - ")
        szPercent = Format(dblPercentComplete, "##0.0% complete ...")

        szFinal = szCurrentItem + szTotalItems + szPercent

        Thread.CurrentThread.Abort()
    End Sub

    ''' <summary>
    ''' Stores the counts in shared fields, builds the text on a separate thread, waits for it, then
    ''' shows the result on the calling thread.
    ''' </summary>
    Sub StartDisplayThread(ByVal nTotalItems As Integer, ByVal nCurrentItem As Integer)
        Dim nCurrentPriority As Integer
        Dim nCurrentThread As Thread

        nGlobalCurrentItem = nCurrentItem
        nGlobalTotalItems = nTotalItems

        nCurrentPriority = Thread.CurrentThread.Priority
        nCurrentThread = New Thread(AddressOf DisplayProgress)
        nCurrentThread.Priority = ThreadPriority.Highest

        ' The caller drops to lowest priority, and Sleep(0) yields, so the worker runs first. The
        ' caller's own priority is restored after Join.
        Thread.CurrentThread.Priority = ThreadPriority.Lowest
        nCurrentThread.Start()
        Thread.Sleep(0)

        ' Join blocks until szFinal is complete. Without it, the status box could show text left
        ' over from an earlier call.
        nCurrentThread.Join()
        Thread.CurrentThread.Priority = nCurrentPriority
        T_QualifierStatus.Text = szFinal
        ' Refresh repaints the status box at once, so the text appears even while the caller is
        ' busy processing items.
        T_QualifierStatus.Refresh()
    End Sub

#End Region

    Private Sub MenuLicenseManager_Click(sender As Object, e As EventArgs)
        Dim strManagerPath As String
        Dim strExecutingDirectory As String
        Dim strDriveLetter As String
        Dim strHandle As String
        Dim strMessage As String

        Try

            strManagerPath = "C:\Program Files\MelsaRia\License Manager"
            ' If the fixed path is missing, the same folder is tried on the drive the application
            ' runs from, so an install on D: looks in "D:\Program Files\MelsaRia\License Manager".
            If Directory.Exists(strManagerPath) = False Then

                strExecutingDirectory = Application.StartupPath.ToString()
                strDriveLetter = Path.GetPathRoot(strExecutingDirectory)
                strManagerPath = strDriveLetter + "Program Files\MelsaRia\License Manager"

                If Directory.Exists(strManagerPath) = False Then
                    MessageBox.Show("The License Manager application was not found.", "Run License Manager")
                    Exit Sub
                End If
            End If

            ' The trailing space leaves no argument after the executable. The command is written
            ' to the log before it is launched.
            strHandle = strManagerPath + "\licmgr.exe" + " "

            strMessage = "Now calling the License Manager using the following options" + vbCrLf
            x9qobj.LogMessage(strMessage)
            x9qobj.LogMessage(strHandle)

            ' X9.100-187 We will call the license manager program directly because it tends
            ' to linger in PF Memory and not dissapear on CLOSE. Then this application cannot call it a second time.
            Try
                ' Style 1 shows the window normally with focus. Shell does not wait here, so the
                ' restart notice appears while the license manager is still open.
                Shell(strHandle, 1)
                strMessage = "If a feature license was added with the License Manager, please restart X9 Qualifier for full product usage."
                MessageBox.Show(strMessage, "Activate License", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Catch excep As Exception
                ' Shell throws if licmgr.exe is not in the folder found above, and that case gets
                ' its own message.
                MessageBox.Show("The License Manager application was not available.", "Run License Manager")
                Exit Sub
            End Try

            Exit Sub

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shares SelectDestinationFile with the Destination File menu item.
    ''' </summary>
    Private Sub DestinationCorrectFile_Click(sender As Object, e As EventArgs) Handles DestinationCorrectFile.Click
        Try

            SelectDestinationFile()

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim currDirPath As String
        Dim strAppPath As String
        Dim strX9CoreFilename As String

        Try

            If (IntPtr.Size = 8) Then
                ' The suffix is added before CreateAppTitleBar runs below, so 64-bit processes
                ' show " x64" in the title.
                g_strAppName += " x64"
            End If

            currDirPath = VBG.g_originalDir
            g_LoadPresetDialog.InitialDirectory = currDirPath
            g_SavePresetDialog.InitialDirectory = currDirPath
            ' No preset file is remembered at start. The next load or save dialog opens in the
            ' original directory with no name filled in.
            g_nINIFilename = ""
            g_nINIDirectory = currDirPath

            strAppPath = Application.StartupPath
            ' When running from a "\bin" folder, the last four characters are cut: "C:\App\bin"
            ' becomes "C:\App".
            If (strAppPath.EndsWith("\bin")) Then
                strAppPath = strAppPath.Substring(0, strAppPath.Length - 4)
            End If
            g_ofdSelectSourceDialog.InitialDirectory = strAppPath

            g_sfdSelectCorrectorDialog.InitialDirectory = strAppPath

            CreateAppTitleBar("")
            CheckWorkingDirectory(1)

            ' If x9core.dll is found next to the X9Viewer, the command line is not used.
            Dim strX9ViewerPath As String
            ' This depends on g_strX9Viewer already holding the viewer's exe path, because
            ' x9core.dll is looked for in that exe's folder.
            strX9ViewerPath = Path.GetDirectoryName(VBG.g_strX9Viewer)
            strX9CoreFilename = My.Computer.FileSystem.CombinePath(strX9ViewerPath, "x9core.dll")
            g_nUCDAnalysis_UseCommandLine = 1 ' True
            ' Any error in the existence check is ignored, and command-line mode stays selected.
            Try
                If File.Exists(strX9CoreFilename) = True Then
                    g_nUCDAnalysis_UseCommandLine = 0 ' False
                End If
            Catch
            End Try

            ' The recent-presets list is attached to the MenuQPresets menu and stored under
            ' g_nINIDirectory. Choosing an entry raises LoadPresetsFile, which is handled just
            ' below.
            g_PresetsList = New PresetsList("X9Qualifier", g_nINIDirectory, MenuQPresets, 9)
        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Opening a preset from the recent list takes the same path as a file chosen in the dialog.
    ''' </summary>
    Private Sub g_PresetsList_LoadPresetsFile(ByVal file_name As String) Handles g_PresetsList.LoadPresetsFile
        LoadPresets(file_name)
    End Sub

    Private Sub MenuLoadSettings_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles MenuLoadSettings.Click
        Dim strCustomPresetFilename As String
        strCustomPresetFilename = ""

        Try

            ' Without an active license, only the demo notice is shown and no dialog opens.
            If (g_nActiveLicenseFlag = 0) Then
                DemoOnlyMessage("Load Custom Presets")
                Exit Sub
            End If

            g_LoadPresetDialog.FileName = g_nINIFilename
            g_LoadPresetDialog.InitialDirectory = g_nINIDirectory
            g_LoadPresetDialog.Title = "Load Custom Presets File"
            g_LoadPresetDialog.Filter = "QPR Files|*.QPR|All Files|*.*"
            If g_LoadPresetDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                strCustomPresetFilename = g_LoadPresetDialog.FileName
            Else
                ' On Cancel, the remembered name is cleared, so the next load or save dialog opens
                ' with no file name.
                g_nINIFilename = ""
                Exit Sub
            End If

            g_nINIDirectory = Path.GetDirectoryName(strCustomPresetFilename)
            g_nINIFilename = strCustomPresetFilename

            ' Results and status colors from an earlier run are cleared, so they are not shown
            ' beside settings that did not produce them.
            g_nActiveQualifierResult = 0
            g_nActiveCorrectorResult = 0
            g_nActiveCorrectTIFFResult = 0

            T_QualifierStatus.Text = ""
            T_QualifierStatus.BackColor = System.Drawing.Color.White
            T_QualifierStatus.ForeColor = System.Drawing.Color.Black

            LoadPresets(strCustomPresetFilename)

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Marks Custom as the active preset, reads the file, and applies it to the GUI. The current
    ''' file boxes, working and results directories, and viewer paths survive the load.
    ''' </summary>
    Private Sub LoadPresets(ByVal strFilename As String)
        Dim strTempFilename As String = ""
        Dim strTempDirectory As String = ""
        Dim strSourceDir As String = ""
        Dim strDestDir As String = ""
        Dim strSourceConvertToUCD As String = ""
        Dim strDestConvertToUCD As String = ""
        Dim strX9ViewerPath As String = ""
        Dim strXMLViewerPath As String = ""
        Dim strTextViewerPath As String = ""
        Dim strCustomPresetFilename As String = ""

        MenuPresetFRB.Checked = False
        MenuPresetOldFRB.Checked = False
        MenuPresetMajorBank.Checked = False
        MenuPresetX9.Checked = False
        MenuPresetMICRMatch.Checked = False
        MenuMMArchive.Checked = False
        MenuPresetBalance.Checked = False
        MenuPresetIQA.Checked = False
        MenuPresetIQAECCHO.Checked = False
        MenuPresetPersonalCheck.Checked = False
        MenuPresetCustom.Checked = True
        MenuPresetPrintCompatible.Checked = False
        MenuPresetBadCharacters.Checked = False
        MenuPresetOriginallyPaper.Checked = False

        Enable_UserInterfaceOptions()

        ' A file that fails to load is also dropped from the recent list, so a stale entry does
        ' not stay offered.
        If (Not FIO.F_LoadSettingsFile(strFilename)) Then
            MessageBox.Show(String.Format("There was a problem loading the presets file: ") & strFilename,
                "X9 Qualifier Load Custom Presets Error")

            g_PresetsList.Remove(strFilename)
            Return
        End If

        ' Added only after a successful read, so the recent list holds only files that loaded.
        g_PresetsList.Add(strFilename)

        ' These values are saved before F_LoadSettingsToGUI overwrites them and restored right
        ' after it. Moving the copies after that call would let the preset replace the user's
        ' files, folders and viewers.
        strTempFilename = T_Filename.Text
        strTempDirectory = T_CorrectorDest.Text
        strSourceDir = VBG.g_ax9workingDir
        strDestDir = VBG.g_ax9resultsDir
        strSourceConvertToUCD = T_SourceConvertToUCD.Text
        strDestConvertToUCD = T_DestinationConvertToUCD.Text
        strX9ViewerPath = VBG.g_strX9Viewer
        strXMLViewerPath = VBG.g_strXMLViewer
        strTextViewerPath = VBG.g_strTextViewer

        F_LoadSettingsToGUI()

        VBG.g_strX9Viewer = strX9ViewerPath
        VBG.g_strXMLViewer = strXMLViewerPath
        VBG.g_strTextViewer = strTextViewerPath

        T_Filename.Text = strTempFilename
        T_CorrectorDest.Text = strTempDirectory
        VBG.g_ax9workingDir = strSourceDir
        VBG.g_ax9resultsDir = strDestDir

        T_SourceConvertToUCD.Text = strSourceConvertToUCD
        T_DestinationConvertToUCD.Text = strDestConvertToUCD

        ' For example, "C:\p\Bank.QPR" gives the title text "Bank Custom ".
        strCustomPresetFilename = Path.GetFileNameWithoutExtension(strFilename)
        strCustomPresetFilename &= " Custom "
        CreateAppTitleBar(strCustomPresetFilename)
    End Sub

    ''' <summary>
    ''' Empties the recent-presets list and resets the title to show no preset name.
    ''' </summary>
    Private Sub MenuClearList_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles MenuClearList.Click
        Try

            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            g_PresetsList.RemoveAll()
            Me.Cursor = System.Windows.Forms.Cursors.Default
            CreateAppTitleBar("")

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same license gate and dialog bookkeeping as loading. The current GUI values are gathered
    ''' first and then written to the chosen file.
    ''' </summary>
    Private Sub MenuSaveSettings_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles MenuSaveSettings.Click
        Dim strTempFilename As String
        Dim strTempTitleText As String

        strTempFilename = ""
        strTempTitleText = ""

        Try

            If (g_nActiveLicenseFlag = 0) Then
                DemoOnlyMessage("Save Custom Presets")
                Exit Sub
            End If

            MenuPresetFRB.Checked = False
            MenuPresetOldFRB.Checked = False
            MenuPresetMajorBank.Checked = False
            MenuPresetX9.Checked = False
            MenuPresetMICRMatch.Checked = False
            MenuMMArchive.Checked = False
            MenuPresetBalance.Checked = False
            MenuPresetIQA.Checked = False
            MenuPresetIQAECCHO.Checked = False
            MenuPresetPersonalCheck.Checked = False
            MenuPresetCustom.Checked = True
            MenuPresetPrintCompatible.Checked = False
            MenuPresetBadCharacters.Checked = False
            MenuPresetOriginallyPaper.Checked = False

            Enable_UserInterfaceOptions()

            g_SavePresetDialog.FileName = g_nINIFilename
            g_SavePresetDialog.InitialDirectory = g_nINIDirectory
            ' The file does not have to exist, so a new preset can be created, and an existing one
            ' prompts before it is overwritten.
            g_SavePresetDialog.CheckFileExists = False
            g_SavePresetDialog.OverwritePrompt = True ' Prompt for overwrite.
            g_SavePresetDialog.Title = "Save Custom Presets File"
            g_SavePresetDialog.Filter = "QPR Files|*.QPR|All Files|*.*"

            If g_SavePresetDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                strTempFilename = g_SavePresetDialog.FileName
            Else
                g_nINIFilename = ""
                Exit Sub
            End If

            g_nINIDirectory = Path.GetDirectoryName(strTempFilename)
            g_nINIFilename = strTempFilename

            g_nActiveQualifierResult = 0
            g_nActiveCorrectorResult = 0
            g_nActiveCorrectTIFFResult = 0

            T_QualifierStatus.Text = ""
            T_QualifierStatus.BackColor = System.Drawing.Color.White
            T_QualifierStatus.ForeColor = System.Drawing.Color.Black

            ' F_SaveGUISettings must run before F_SaveSettingsFile, so the file receives the
            ' values now on screen.
            F_SaveGUISettings()

            ' If saving fails, the title and the recent list are left unchanged.
            If (Not FIO.F_SaveSettingsFile(strTempFilename)) Then
                MessageBox.Show(String.Format("There was a problem saving the presets file: ") & strTempFilename,
                    "X9 Qualifier Save Custom Presets Error")
                Exit Sub
            End If

            strTempTitleText = Path.GetFileNameWithoutExtension(strTempFilename)
            strTempTitleText &= " Custom "
            CreateAppTitleBar(strTempTitleText)
            g_PresetsList.Add(strTempFilename)

        Catch excep As Exception
            MessageBox.Show("Error. " + excep.Message)
        End Try
    End Sub

End Class
