Imports System.IO
Imports MelsaRia.X9Lib

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "File names"

    ''' <summary>
    ''' The source file of the current tab: the UCD source on the UCD tab, otherwise the X9.37 file.
    ''' </summary>
    Private Function CurrentSourceFile() As String
        ' When the UCD tab is showing, the UCD source box decides. Any other tab falls to
        ' T_Filename, so the .lst, .xml and .ana names built below follow whichever tab is
        ' selected at the moment of the call.
        If MainX9QTab.SelectedTab Is UCDTab Then Return T_SourceConvertToUCD.Text
        Return T_Filename.Text
    End Function

    ' The engine's pick list, report and analysis go into the working directory as
    ' <source name>.lst, .xml and .ana (as the command line names them).
    Private Sub BuildSuspectsFilename()
        ' Path.GetFileName keeps the source extension and appends another. For example, source
        ' "C:\in\day1.x9" with working directory "D:\work" gives "D:\work\day1.x9.lst".
        VBG.g_PickFile = Path.Combine(VBG.g_ax9workingDir, Path.GetFileName(CurrentSourceFile()) & ".lst")
    End Sub

    ''' <summary>
    ''' This uses the same naming rule as the pick list, with ".xml", so a later CopyResultsFiles
    ''' finds the report under the matching name.
    ''' </summary>
    Private Sub BuildReportFilename()
        VBG.g_ReportFile = Path.Combine(VBG.g_ax9workingDir, Path.GetFileName(CurrentSourceFile()) & ".xml")
    End Sub

    Private Sub BuildAnalysisFilename()
        VBG.g_AnalysisFile = Path.Combine(VBG.g_ax9workingDir, Path.GetFileName(CurrentSourceFile()) & ".ana")
    End Sub

    ''' <summary>
    ''' Copies the log, report, pick list and analysis of the last run from the working directory
    ''' to the results directory, where the View menu looks for the log and the analysis.
    ''' </summary>
    Private Sub CopyResultsFiles()
        Dim strName As String = Path.GetFileName(CurrentSourceFile())
        ' These lengths are read outside the Try, so the two directory globals and the current
        ' source box must not be Nothing when this runs.
        If VBG.g_ax9workingDir.Length = 0 Or VBG.g_ax9resultsDir.Length = 0 Or strName.Length = 0 Then Return
        Try
            If Not Directory.Exists(VBG.g_ax9resultsDir) Then Directory.CreateDirectory(VBG.g_ax9resultsDir)
            ' Each missing file is skipped without a message, so a run that made only a log copies
            ' just the .log.
            For Each strExt As String In New String() {".log", ".xml", ".lst", ".ana"}
                Dim strSource As String = Path.Combine(VBG.g_ax9workingDir, strName & strExt)
                ' Overwrite is on, so results from an earlier run of a source with the same file
                ' name are replaced.
                If File.Exists(strSource) Then File.Copy(strSource, Path.Combine(VBG.g_ax9resultsDir, strName & strExt), True)
            Next
        Catch ex As Exception
            ' Any failure, such as a locked file, ends the loop at that point. Files already
            ' copied stay in the results directory.
            VBG.logMessage("There was a problem copying the results files to " & VBG.g_ax9resultsDir & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the file at the top of the source file list (five entries).
    ''' </summary>
    Private Sub addToRecentFileList(ByVal strFilename As String)
        ' The new name goes first with its own casing. The loop below drops every entry equal to
        ' it ignoring case, so there are no duplicates.
        Dim lstNames As New List(Of String)
        lstNames.Add(strFilename)
        ' For example, {"a","b","c","",""} with "B" added gives the list {"B","a","c"}, because
        ' the old "b" is skipped.
        For Each s As String In g_strInputFilenames
            If s IsNot Nothing AndAlso s.Length > 0 AndAlso String.Compare(s, strFilename, True) <> 0 Then lstNames.Add(s)
        Next
        ' The array keeps its length. Names beyond it are dropped, which removes the oldest entry
        ' when the list is full.
        For i As Integer = 0 To g_strInputFilenames.Length - 1
            ' Unused slots get "" rather than Nothing, which F_LoadSettingsToGUI relies on when it
            ' reads each entry's Length.
            g_strInputFilenames(i) = If(i < lstNames.Count, lstNames(i), "")
        Next
        T_Filename.Items.Clear()
        For Each s As String In g_strInputFilenames
            If s.Length > 0 Then T_Filename.Items.Add(s)
        Next
        ' The text is set after the list is rebuilt, because clearing the items can also affect
        ' the box text.
        T_Filename.Text = strFilename
    End Sub

    Private Sub ClearResults()
        ' The five result codes go back to 0 and the status box goes back to empty, white and
        ' black, the same state the settings load leaves.
        g_nActiveQualifierResult = 0
        g_nActiveCorrectorResult = 0
        g_nActiveCorrectTIFFResult = 0
        g_nActiveConversionResult = 0
        g_nActiveAnalysisResult = 0
        T_QualifierStatus.Text = ""
        T_QualifierStatus.BackColor = System.Drawing.Color.White
        T_QualifierStatus.ForeColor = System.Drawing.Color.Black
    End Sub

    Private Sub SelectSourceFile()
        g_ofdSelectSourceDialog.Title = "Select Source File"
        g_ofdSelectSourceDialog.Filter = "937 Files|*.*|All Files|*.*"
        ' Path.GetDirectoryName of a bare name such as "day1.x9" is "", which leaves the dialog's
        ' own start folder.
        If T_Filename.Text.Length > 0 Then g_ofdSelectSourceDialog.InitialDirectory = Path.GetDirectoryName(T_Filename.Text)
        If g_ofdSelectSourceDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            addToRecentFileList(g_ofdSelectSourceDialog.FileName)
            ' Results are cleared only after OK. Cancel keeps the current file and its results.
            ClearResults()
        End If
    End Sub

    Private Sub SelectDestinationFile()
        g_sfdSelectCorrectorDialog.Title = "Select Destination File"
        g_sfdSelectCorrectorDialog.Filter = "937 Files|*.*|All Files|*.*"
        g_sfdSelectCorrectorDialog.CreatePrompt = False
        ' The save dialog asks before replacing an existing file but never asks to create a new
        ' one.
        g_sfdSelectCorrectorDialog.OverwritePrompt = True
        If T_CorrectorDest.Text.Length > 0 Then g_sfdSelectCorrectorDialog.InitialDirectory = Path.GetDirectoryName(T_CorrectorDest.Text)
        If g_sfdSelectCorrectorDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            T_CorrectorDest.Text = g_sfdSelectCorrectorDialog.FileName
        End If
    End Sub

#End Region

#Region "Window"

    ''' <summary>
    ''' Waits the given number of seconds (at most 30) while the windows keep painting.
    ''' </summary>
    Private Sub WaitUpTo30Seconds(ByVal nSeconds As Integer)
        ' The wait is capped at 30 seconds, so a request for 45 waits 30. Zero or a negative value
        ' skips the loop entirely.
        Dim dtEnd As Date = Now.AddSeconds(Math.Min(nSeconds, 30))
        Do While Now < dtEnd
            ' DoEvents also handles clicks and menu commands, so other handlers on this form can
            ' run during the wait.
            Application.DoEvents()
            ' Sleeping 50 ms between pumps gives about twenty message passes a second without
            ' spinning the CPU.
            System.Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' The title bar: the preset in use (empty for none), the program, its version and edition.
    ''' </summary>
    Private Sub CreateAppTitleBar(ByVal strPreset As String)
        ' ApplyPreset passes its title with a trailing space, so "FRB" becomes "FRB - " ahead of
        ' the program name. An empty preset leaves only the name, version and edition.
        Me.Text = If(strPreset.Length > 0, strPreset & "- ", "") & g_strAppName & " " & g_strVersionNumber & " " & g_strEditionStyle
    End Sub

    ''' <summary>
    ''' Makes the test selections and thresholds editable (the MICR tests keep the state the
    ''' licence gives them).
    ''' </summary>
    Private Sub Enable_UserInterfaceOptions()
        For Each page As TabPage In TabControl1.TabPages
            page.Enabled = True
        Next
        ' This box is enabled on its own, apart from its tab page.
        T_MinRCCThreshold.Enabled = True
    End Sub

#End Region

#Region "Menus"

    Private Sub MenuWorkingDir_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuWorkingDir.Click
        Dim fbd As New FolderBrowserDialog
        fbd.Description = "Select Working Directory"
        fbd.SelectedPath = VBG.g_ax9workingDir
        ' Choosing the same folder again does nothing, so the derived file names are rebuilt only
        ' when the directory really changes.
        If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK AndAlso fbd.SelectedPath <> VBG.g_ax9workingDir Then
            VBG.g_ax9workingDir = fbd.SelectedPath
            ' FIO is kept in step so the new directory is what the settings hold.
            FIO.s_WorkingDirectory = VBG.g_ax9workingDir
            CheckWorkingDirectory(0)
            ' These run after the new directory is stored, so all three names point into the new
            ' folder.
            BuildSuspectsFilename()
            BuildReportFilename()
            BuildAnalysisFilename()
        End If
    End Sub

    Private Sub MenuResultsDir_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuResultsDir.Click
        Dim fbd As New FolderBrowserDialog
        fbd.Description = "Select Results Directory"
        fbd.SelectedPath = VBG.g_ax9resultsDir
        ' The directory is stored even when unchanged. No names are rebuilt, because the derived
        ' names live only in the working directory.
        If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            VBG.g_ax9resultsDir = fbd.SelectedPath
            FIO.s_ResultsDirectory = VBG.g_ax9resultsDir
        End If
    End Sub

    ''' <summary>
    ''' Cancel Current Operation: asks the engine and the TIFF folder batch to stop.
    ''' </summary>
    Private Sub MenuAbortOp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuAbortOp.Click
        ' ACT_NONE means nothing is running, so nothing is flagged and the user is told.
        If g_nActiveOperation = ACT_NONE Then
            MessageBox.Show("There is no operation in progress.", "Cancel Current Operation")
            Return
        End If
        ' The handler only sets these three flags and returns. Stopping happens wherever they are
        ' read.
        g_nAbortApplication = 1
        x9qobj.ProgressStatus = X9ProgressStatus.CancelOperation
        MainForm.g_nTIFFCorrectDirEnable = 0
    End Sub

    Private Sub ExitApp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExitApp.Click
        ' A positive result from CheckForActivity leaves the form open.
        If CheckForActivity("Exit") > 0 Then Return
        Me.Close()
    End Sub

    Private Sub AboutDialog_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AboutDialog.Click
        Dim dlg As New AboutDlgForm
        Dim strVersion As String = ""
        Try
            ' A failing GetVersion is swallowed, so strVersion stays "" and the label reads just
            ' "AX9Lib ".
            x9qobj.GetVersion(strVersion, 0, 0, 0, 0)
        Catch
        End Try
        dlg.AboutX9QVersion.Text = g_strAppName & " " & g_strVersionNumber & " " & g_strEditionStyle
        dlg.AboutAx9LibVersion.Text = "AX9Lib " & strVersion
        ' A licence flag of 0 shows "Free Version" in place of the licence text.
        dlg.AboutAx9LibLicense.Text = If(g_nActiveLicenseFlag = 0, "Free Version", g_strAX9LibLicenseAvailability)
        dlg.AboutAMPLibLicense.Text = If(g_strAMPLibLicenseAvailability.Length > 0, g_strAMPLibLicenseAvailability, "AMPLib not licensed")
        ' Hex writes the bits in hexadecimal, so a value of 255 shows as "&HFF".
        dlg.AboutAMPLibLicenseDetails.Text = "AMPLib tier " & g_nAMPLibLicenseFlag & ", licence bits &H" & Hex(g_nAMPLicenseBits)
        dlg.ShowDialog(Me)
        ' The modal dialog is disposed once ShowDialog returns.
        dlg.Dispose()
    End Sub

#End Region

#Region "Presets"

    ''' <summary>
    ''' Applies a built-in preset: its menu item alone is checked, exactly the given tests are on,
    ''' every threshold takes the X9.100-181 value, and the previous results are cleared.
    ''' </summary>
    Private Sub ApplyPreset(ByVal menu As MenuItem, ByVal strTitle As String, ByVal tests As CheckBox())
        ' MenuPresetCustom is in this list, so choosing any built-in preset unchecks it.
        For Each m As MenuItem In New MenuItem() {MenuPresetX9, MenuPresetIQA, MenuPresetIQAECCHO, MenuPresetFRB, MenuPresetOldFRB, MenuPresetMajorBank, MenuPresetMICRMatch, MenuMMArchive, MenuPresetBalance, MenuPresetPersonalCheck, MenuPresetPrintCompatible, MenuPresetBadCharacters, MenuPresetOriginallyPaper, MenuPresetCustom}
            m.Checked = m Is menu
        Next
        For Each cb As CheckBox In AllTests()
            ' Array.IndexOf compares by reference, so every box in AllTests that is not in the
            ' preset's list is unchecked.
            cb.Checked = Array.IndexOf(tests, cb) >= 0
        Next
        B_TestAllItems.Checked = False
        B_TestMicrUpsideDown.Checked = False
        B_DepositSlipAsPCSize.Checked = True
        ' Values pair with the boxes below by index, 40 of each. For example, index 10,
        ' T_CompMinFrontSize, gets "414", and index 22, T_MinMicrConfidence, gets "80.0".
        Dim values As String() = {"4.2", "9.40", "2.28", "4.52", "4.2", "6.25", "2.28", "4.52", ".60", ".50", "414", "130000", "414", "100000",
            "2.1", "39.0", "0.0", "39.0", "94.0", "94.0", "94.0", "0.0", "80.0", "100.0", "10.0", "10.0",
            "1.0", "1.0", "1.0", "1.0", "1.0", "1.0", "1.0", "1.0", "3", "3", "500", "3", "3", "500"}
        Dim boxes As TextBox() = {T_DimMinWidth, T_DimMaxWidth, T_DimMinHeight, T_DimMaxHeight, T_PCDimMinWidth, T_PCDimMaxWidth, T_PCDimMinHeight, T_PCDimMaxHeight, T_DimMaxHeightDelta, T_DimMaxWidthDelta, T_CompMinFrontSize, T_CompMaxFrontSize, T_CompMinBackSize, T_CompMaxBackSize,
            T_DarkMinFront, T_DarkMaxFront, T_DarkMinBack, T_DarkMaxBack, T_ConfMinAuxOnUs, T_ConfMinRoute, T_ConfMinOnUs, T_ConfMinAmount, T_MinMicrConfidence, T_MinRCCThreshold, T_FrontSkew, T_BackSkew,
            T_FTCUpperLeft, T_FTCLowerLeft, T_FTCUpperRight, T_FTCLowerRight, T_BTCUpperLeft, T_BTCLowerLeft, T_BTCUpperRight, T_BTCLowerRight, T_SpotFrontWidth, T_SpotFrontHeight, T_SpotFrontDensity, T_SpotBackWidth, T_SpotBackHeight, T_SpotBackDensity}
        ' The loop runs over the boxes, so a value left over at the end is ignored and a missing
        ' one throws IndexOutOfRangeException.
        For i As Integer = 0 To boxes.Length - 1
            boxes(i).Text = values(i)
        Next
        ' Enabling and clearing come after the values are written, and the title changes last.
        Enable_UserInterfaceOptions()
        ClearResults()
        CreateAppTitleBar(strTitle & " ")
    End Sub

    Private Function AllTests() As CheckBox()
        ' There are 15 general tests plus the 16 TIFF tag tests, 31 in all. B_OpPrivateTags is in
        ' neither list, so a preset leaves it as it was.
        Return {B_OpDecompression, B_OpCompSize, B_OpDimensions, B_OpImageDarkness, B_OpSpotNoise, B_OpImageSkew, B_OpCorners, B_OpMICRMismatch, B_OpIRDMicrMismatch,
            B_OpX937Format, B_OpMissingImage, B_OpPrintReady, B_OpBalance, B_OpType, B_OpBadChars}.Concat(TIFFTagTests()).ToArray()
    End Function

    ' The X9.100-181 TIFF tag tests.
    Private Function TIFFTagTests() As CheckBox()
        Return {B_OpCompG4, B_OpResolution, B_OpRes200dpi, B_OpBW, B_OpMultipleStrips, B_OpFillOrder, B_OpPhotoInterp, B_OpOrientation, B_OpEndianDir, B_OpMissingTags, B_OPTIFFOptions, B_OpSubFile, B_OpValidEOFB, B_OpWrongDataType, B_OpDataMismatch, B_OpNotTIFF}
    End Function

    Private Function Tests(ByVal withTIFFTags As Boolean, ByVal ParamArray others As CheckBox()) As CheckBox()
        ' With True, the result is the 16 tag tests followed by the others, so PresetX9 checks 20
        ' boxes. A box listed twice is harmless, because ApplyPreset only tests membership.
        Return If(withTIFFTags, TIFFTagTests().Concat(others).ToArray(), others)
    End Function

    Private Sub PresetX9()
        ApplyPreset(MenuPresetX9, "X9.100-181", Tests(True, B_OpX937Format, B_OpMissingImage, B_OpCompSize, B_OpDimensions))
    End Sub

    Private Sub PresetX9_181_IQA()
        ApplyPreset(MenuPresetIQA, "X9.100-181 IQA", Tests(True, B_OpX937Format, B_OpMissingImage, B_OpCompSize, B_OpDimensions, B_OpDecompression, B_OpImageDarkness, B_OpSpotNoise, B_OpImageSkew, B_OpCorners, B_OpMICRMismatch, B_OpIRDMicrMismatch))
    End Sub

    Private Sub PresetIQAECCHO()
        ApplyPreset(MenuPresetIQAECCHO, "ECCHO IQA", Tests(True, B_OpX937Format, B_OpMissingImage, B_OpCompSize, B_OpDimensions, B_OpDecompression, B_OpImageDarkness, B_OpSpotNoise, B_OpImageSkew, B_OpCorners))
    End Sub

    Private Sub PresetFRB()
        ApplyPreset(MenuPresetFRB, "FRB", Tests(True, B_OpX937Format, B_OpMissingImage, B_OpCompSize, B_OpDimensions, B_OpBalance, B_OpBadChars))
        ' ApplyPreset never touches the byte-order or encoding buttons. These two presets set them
        ' afterwards, and every other preset keeps whatever was selected.
        FCT_EBCDIC.Checked = True
        FBO_Motorola.Checked = True
    End Sub

    Private Sub PresetOldFRB()
        ' Old FRB picks four tag tests one by one instead of the full set of 16.
        ApplyPreset(MenuPresetOldFRB, "FRB (Old)", Tests(False, B_OpX937Format, B_OpMissingImage, B_OpCompG4, B_OpResolution, B_OpBW, B_OpNotTIFF, B_OpMissingTags, B_OpBalance))
    End Sub

    Private Sub PresetMajorBank()
        ApplyPreset(MenuPresetMajorBank, "Major Bank", Tests(True, B_OpX937Format, B_OpMissingImage, B_OpCompSize, B_OpDimensions, B_OpBalance, B_OpType))
        FCT_EBCDIC.Checked = True
        FBO_Motorola.Checked = True
    End Sub

    Private Sub PresetMICRMatch()
        ApplyPreset(MenuPresetMICRMatch, "MICR Match", Tests(False, B_OpDecompression, B_OpMICRMismatch, B_OpIRDMicrMismatch))
    End Sub

    Private Sub PresetMICRMatchArchive()
        ApplyPreset(MenuMMArchive, "MICR Match Archive", Tests(False, B_OpDecompression, B_OpMICRMismatch))
        ' This must follow ApplyPreset, which unchecks B_TestAllItems.
        B_TestAllItems.Checked = True
    End Sub

    Private Sub PresetBalance()
        ApplyPreset(MenuPresetBalance, "Balance", Tests(False, B_OpBalance))
    End Sub

    Private Sub PresetPersonalCheck()
        ApplyPreset(MenuPresetPersonalCheck, "Personal Check", Tests(False, B_OpDimensions))
    End Sub

    Private Sub PresetPrintCompatible()
        ApplyPreset(MenuPresetPrintCompatible, "Print Compatible", Tests(False, B_OpX937Format, B_OpMissingImage, B_OpPrintReady))
    End Sub

    Private Sub PresetBadCharacters()
        ApplyPreset(MenuPresetBadCharacters, "Bad Characters", Tests(False, B_OpBadChars))
    End Sub

    ' Not Originally Paper: with the MICR read confidence at 0, Test File hands the RCC
    ' threshold to the engine.
    Private Sub PresetOriginallyPaper()
        ApplyPreset(MenuPresetOriginallyPaper, "Originally Paper", Tests(False, B_OpDecompression))
        ' This must follow ApplyPreset, which writes "80.0" to this box.
        T_MinMicrConfidence.Text = "0"
    End Sub

    Private Sub MenuPresets_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuPresetX9.Click, MenuPresetIQA.Click, MenuPresetIQAECCHO.Click, MenuPresetFRB.Click, MenuPresetOldFRB.Click, MenuPresetMajorBank.Click, MenuPresetMICRMatch.Click, MenuMMArchive.Click, MenuPresetBalance.Click, MenuPresetPersonalCheck.Click, MenuPresetPrintCompatible.Click, MenuPresetBadCharacters.Click, MenuPresetOriginallyPaper.Click
        ' The check comes before any change, so a refused click leaves the menus, tests and title
        ' untouched.
        If CheckForActivity("Presets") > 0 Then Return
        If sender Is MenuPresetX9 Then
            PresetX9()
        ElseIf sender Is MenuPresetIQA Then
            PresetX9_181_IQA()
        ElseIf sender Is MenuPresetIQAECCHO Then
            PresetIQAECCHO()
        ElseIf sender Is MenuPresetFRB Then
            PresetFRB()
        ElseIf sender Is MenuPresetOldFRB Then
            PresetOldFRB()
        ElseIf sender Is MenuPresetMajorBank Then
            PresetMajorBank()
        ElseIf sender Is MenuPresetMICRMatch Then
            PresetMICRMatch()
        ElseIf sender Is MenuMMArchive Then
            PresetMICRMatchArchive()
        ElseIf sender Is MenuPresetBalance Then
            PresetBalance()
        ElseIf sender Is MenuPresetPersonalCheck Then
            PresetPersonalCheck()
        ElseIf sender Is MenuPresetPrintCompatible Then
            PresetPrintCompatible()
        ElseIf sender Is MenuPresetBadCharacters Then
            PresetBadCharacters()
        Else
            ' Each other handled sender has its own branch, so this branch serves
            ' MenuPresetOriginallyPaper. A menu item added to Handles without a branch would also
            ' land here.
            PresetOriginallyPaper()
        End If
    End Sub

    ''' <summary>
    ''' Custom: the current selections stay and every option is editable.
    ''' </summary>
    Private Sub MenuPresetCustom_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MenuPresetCustom.Click
        ' Unlike ApplyPreset's fixed list, this walks every item in MenuQPresets. No test or
        ' threshold changes, and previous results are not cleared.
        For Each m As MenuItem In MenuQPresets.MenuItems
            m.Checked = m Is MenuPresetCustom
        Next
        Enable_UserInterfaceOptions()
        CreateAppTitleBar("Custom ")
    End Sub

    ''' <summary>
    ''' Turns the checked TIFF tag, image and file tests into the engine's TTP_ test mask.
    ''' </summary>
    Private Sub SetTIFFTagTests(ByRef nMask As Integer)
        ' There are 27 box-to-flag pairs. Spot noise, skew, corners, IRD MICR mismatch and bad
        ' characters have no pair, so they never add to this mask.
        Dim pairs As Object(,) = {{B_OpValidEOFB, TTP_NOTEOFB}, {B_OpCompG4, TTP_COMPRESSIONG4}, {B_OpCompSize, TTP_COMPRESSEDSIZE}, {B_OpDimensions, TTP_DIMENSION},
            {B_OpDecompression, TTP_DECOMPRESSION}, {B_OpImageDarkness, TTP_DARKNESS}, {B_OpMICRMismatch, TTP_MICRMISMATCH}, {B_OpResolution, TTP_RESOLUTION},
            {B_OpBW, TTP_BW}, {B_OpMissingImage, TTP_IMAGEMISSING}, {B_OpNotTIFF, TTP_NOTTIFF}, {B_OpWrongDataType, TTP_DATATYPE}, {B_OpDataMismatch, TTP_MISSMATCH},
            {B_OpOrientation, TTP_ORIENTATION}, {B_OpMultipleStrips, TTP_MULTISTRIP}, {B_OpX937Format, TTP_X937FORMAT}, {B_OpRes200dpi, TTP_RESOLUTION200},
            {B_OpFillOrder, TTP_FILL}, {B_OpPhotoInterp, TTP_PHOTOINTERP}, {B_OpEndianDir, TTP_ENDIAN}, {B_OpMissingTags, TTP_TAGSMISSING}, {B_OPTIFFOptions, TTP_TIFFOPTIONS},
            {B_OpSubFile, TTP_SUBFILE}, {B_OpPrivateTags, TTP_PRIVATETAGS}, {B_OpPrintReady, TTP_PRINTREADYTEST}, {B_OpBalance, TTP_EXCHANGENOTBALANCED}, {B_OpType, TTP_FILETYPE}}
        ' The caller's mask is replaced, not merged, since it is reset to 0 before any bit is
        ' added.
        nMask = 0
        For i As Integer = 0 To pairs.GetLength(0) - 1
            ' Each checked box ORs its TTP_ flag in, so the result is the OR of the flags of all
            ' checked boxes. With none checked, it stays 0.
            If DirectCast(pairs(i, 0), CheckBox).Checked Then nMask = nMask Or CInt(pairs(i, 1))
        Next
    End Sub

#End Region

End Class
