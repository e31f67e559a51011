' Handles a set of main-form events for bad-character correction: viewing the latest format
' analysis log in an external text viewer, blocking overlapping long operations, running the
' correction, showing right-click help, and picking a destination file for MICR correction.
' CorrectorGoBadChar_Click calls CheckForActivity first. It then checks license flags and whether
' a qualifier run is recorded, and prepares the working and results directories. Next it
' configures x9qobj and a ProgressDialog, runs BadCharCorrection, and turns the returned code into
' status text, a color and message boxes. The handlers share module-level state:
' g_nActiveOperation, the g_nActive…Result flags and the VBG directory settings. The order in
' which these are checked and assigned decides what later clicks may do.
Imports System.IO
Imports System.Runtime.InteropServices
Imports MelsaRia.X9Lib
Imports Ax9
Imports x9

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the log from the most recent format analysis in the configured text viewer. It
    ''' proceeds only when licensed, when the UCD tab is the selected tab, and when
    ''' g_nActiveAnalysisResult is nonzero.
    ''' </summary>
    Private Sub MenuViewICLFormat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuViewICLFormat.Click
        Try
            If (g_nActiveLicenseFlag = 0) Then
                DemoOnlyMessage("View Analysis")
                Exit Sub
            End If
            ' The check compares the tab's Name, not its caption, so the tab must keep the name
            ' UCDTab for this handler to go on.
            If MainX9QTab.SelectedTab.Name <> "UCDTab" Then
                MessageBox.Show("There is no recent ICL format analysis from the UCD tab to view.", "View Analysis")
                Exit Sub
            End If
            If (g_nActiveAnalysisResult = 0) Then
                MessageBox.Show("There is no recent ICL format analysis to view.", "View Analysis")
                Exit Sub
            End If

            Dim analysisPath, analysisFile, viewCommand As String

            ' ACTIVE_ANALYSIS_SOURCE selects sourceanalysis.log, and any other nonzero value
            ' selects destanalysis.log. Both are looked up in the working directory.
            If (g_nActiveAnalysisResult = ACTIVE_ANALYSIS_SOURCE) Then
                analysisFile = "sourceanalysis.log"
            Else
                analysisFile = "destanalysis.log"
            End If
            analysisPath = My.Computer.FileSystem.CombinePath(VBG.g_ax9workingDir, analysisFile)

            ' Both paths are wrapped in double quotes so Shell sees one program and one argument
            ' even when a folder name contains spaces. For a viewer at A B\v.exe, the command
            ' becomes "A B\v.exe" followed by the quoted log path.
            viewCommand = """" & VBG.g_strTextViewer & """ """ & analysisPath & """"


            Dim msg As String
            msg = "Now calling the text file viewer using the following options" + vbCrLf
            ' The command line is logged before launching, so the log shows what was attempted
            ' even when the viewer fails to start.
            x9qobj.LogMessage(msg)
            x9qobj.LogMessage(viewCommand)


            Dim ex As Exception
            Try
                ' A failure to start the viewer is caught here, giving a viewer-specific message
                ' instead of the outer generic error.
                Shell(viewCommand, AppWinStyle.NormalFocus)
            Catch ex
                MessageBox.Show("The text viewer application was not available.", "View Analysis")
            End Try

        Catch ex As Exception
            MessageBox.Show("Error. " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 1 after warning the user, naming the running operation, when g_nActiveOperation is
    ''' anything but ACT_NONE. Otherwise it returns 0 silently. Callers treat any result above 0 as
    ''' a reason to stop.
    ''' </summary>
    Private Function CheckForActivity(ByVal strTitle As String) As Integer
        Dim msg As String = ""

        If g_nActiveOperation <> ACT_NONE Then
            If g_nActiveOperation = ACT_QUALIFY Then
                msg = "There is already a qualify operation in progress. " + "Please cancel or wait for the operation to complete."
            ElseIf g_nActiveOperation = ACT_CORRECT Then
                msg = "There is already a correction operation in progress. " + "Please cancel or wait for the operation to complete."
            ElseIf g_nActiveOperation = ACT_CORRECTMICR Then
                msg = "There is already a MICR correction operation in progress. " + "Please cancel or wait for the operation to complete."
            ElseIf g_nActiveOperation = ACT_CONVERT Then
                msg = "There is already a conversion operation in progress. " + "Please cancel or wait for the operation to complete."
            ElseIf g_nActiveOperation = ACT_ANALYSIS Then
                msg = "There is already an analysis operation in progress. " + "Please cancel or wait for the operation to complete."
            Else
                msg = "There is already an operation in progress. " + "Please cancel or wait for the operation to complete."
            End If
            MessageBox.Show(msg, strTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            CheckForActivity = 1
        Else
            CheckForActivity = 0
        End If
    End Function
    ''' <summary>
    ''' Corrects bad characters in the source file named in T_Filename, writing to T_CorrectorDest.
    ''' Every precondition below exits before the buttons are disabled. Only the BadCharCorrection
    ''' call and the result handling run with g_nActiveOperation set.
    ''' </summary>
    Private Sub CorrectorGoBadChar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CorrectorGoBadChar.Click
        ' SelectedIndex is -1 when nothing is selected, so these 1-based choices become 0 in that
        ' case. nTIFFByteOrderChoice stays 0-based.
        Dim nEncodingChoice As Integer = C_Encoding.SelectedIndex + 1
        Dim nByteOrderChoice As Integer = C_ByteOrder.SelectedIndex + 1
        Dim nTIFFByteOrderChoice As Integer = C_TIFFByteOrder.SelectedIndex
        Dim nOutputEncoding As Integer
        Dim nOutputItemOrder As Integer = 0
        Dim nOutputTIFFByteOrder As Integer
        Dim strTIFFFileFormat As String = ""
        ' The TIFF byte order keeps the combo box's 0-based index unchanged.
        nOutputTIFFByteOrder = nTIFFByteOrderChoice

        Try

            ' The activity check comes first so that nothing, not even the status field, changes
            ' while another operation runs.
            If CheckForActivity("X9.37 Correct Bad Characters") > 0 Then
                'Error message already displayed
                Exit Sub
            End If
            Dim workingDirectory, resultsDirectory As String
            Dim result As Integer
            g_nActiveOperation = ACT_NONE
            ' The progress status is reset to Go so this run starts from that state, regardless of
            ' how the previous operation ended.
            x9qobj.ProgressStatus = X9ProgressStatus.Go
            T_QualifierStatus.Text = ""
            T_QualifierStatus.BackColor = Color.White
            T_QualifierStatus.ForeColor = Color.Black
            Dim strFile As String = ""
            Dim strMsg As String = ""
            Dim fileType As String = ""

            ' Both file names must be non-empty. Otherwise the Else branch names the missing one
            ' and clears the qualifier, corrector and TIFF result flags.
            If T_Filename.Text.Length > 0 And
                   T_CorrectorDest.Text.Length > 0 Then
                If (g_nActiveLicenseFlag = 0) Then
                    DemoOnlyMessage("X9.37 Correct Bad Characters")
                    Exit Sub
                End If
                ' License tiers are compared numerically. Below 2 allows no correction, and below
                ' 8 allows correction only with Image Convert and Image Repair off. For example, a
                ' flag of 4 passes here but is stopped by either of the next two checks if its box
                ' is ticked.
                If (g_nAMPLibLicenseFlag < 2) Then
                    MessageBox.Show(
                        String.Format("This computer is not licensed for " + "X9.37 correction. " + "Please contact GaldaLin sales for " +
                                                          "additional licenses."), "X9.37 Correct Bad Characters", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                If (g_nAMPLibLicenseFlag < 8 And B_ConvertImages.Checked = True) Then
                    MessageBox.Show(
                        String.Format("This computer is not licensed for the AMPLib Image Convert " + "function. " + "Please contact GaldaLin sales for " +
                                                          "additional licenses or turn off Image Convert in the Correct Options tab."), "X9.37 Correct Bad Characters", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                If (g_nAMPLibLicenseFlag < 8 And B_RepairImages.Checked = True) Then
                    MessageBox.Show(
                        String.Format("This computer is not licensed for the AMPLib Image Repair " + "function. " + "Please contact GaldaLin sales for " +
                                                          "additional licenses or turn off Image Repair in the Correct Options tab."), "X9.37 Correct Bad Characters", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                ' A qualifier run must be recorded as a nonzero g_nActiveQualifierResult. This
                ' handler sets that flag to 1 after a correction run and to 0 when a file name is
                ' missing.
                If (g_nActiveQualifierResult = 0) Then
                    MessageBox.Show("Please press Test File to run the qualifier and then try " +
                                    "Correct Bad Characters again.", "X9.37 Correct Bad Characters")
                    Exit Sub
                End If
                ' The extension is compared case-sensitively against exactly ".TIF" and ".tif".
                fileType = Path.GetExtension(T_Filename.Text)
                If fileType = ".TIF" Or fileType = ".tif" Then
                    MessageBox.Show("Correct Bad Characters cannot be run on TIFF source " + "files.", "X9.37 Correct Bad Characters")
                    Exit Sub
                End If
                ' With no working directory configured, an Images folder beside the source is
                ' written into VBG.g_ax9workingDir, so the default persists for later operations.
                ' A source in D:\Data gives D:\Data\Images.
                If (VBG.g_ax9workingDir.Length = 0) Then
                    VBG.g_ax9workingDir = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                End If
                If (VBG.g_ax9workingDir.Length > 0) Then
                    workingDirectory = VBG.g_ax9workingDir
                    ' If creating the folder throws, the run stops with a warning that points to
                    ' the Files Setup tab.
                    If Directory.Exists(workingDirectory) = False Then
                        Try
                            Directory.CreateDirectory(workingDirectory)
                        Catch
                            MessageBox.Show(String.Format("The working directory specified does not exist. " + "Enter a new value in the Files Setup tab and " + "try again."), "X9.37 " + "Correct Bad Characters", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Exit Sub
                        End Try
                    End If
                End If
                ' An existing destination is deleted before anything else. If deletion throws, for
                ' example because another program holds the file, the run stops here.
                If File.Exists(T_CorrectorDest.Text) = True Then
                    Try
                        File.Delete(T_CorrectorDest.Text)
                    Catch
                        MessageBox.Show(String.Format("Unable to delete destination filename: ") & T_CorrectorDest.Text &
                                    ". The file may be in use by another program.", "X9.37 Correct Bad Characters", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End Try
                End If
                ' The results directory defaults the same way, to a Results folder beside the
                ' source file.
                If (VBG.g_ax9resultsDir.Length = 0) Then
                    VBG.g_ax9resultsDir = Path.GetDirectoryName(T_Filename.Text) & "\Results"
                End If
                If (VBG.g_ax9resultsDir.Length > 0) Then
                    resultsDirectory = VBG.g_ax9resultsDir
                    ' A failed creation here only shows a warning; execution continues to the
                    ' correction.
                    If Directory.Exists(resultsDirectory) = False Then
                        Try
                            Directory.CreateDirectory(resultsDirectory)
                        Catch
                            MessageBox.Show(String.Format("The results directory specified does " + "not exist. Reenter a new value in the Files" + " Setup tab and try again."), "X9.37 Correct Bad " +
                                            "Characters",
                                            MessageBoxButtons.OK, (MessageBoxIcon.Warning))
                        End Try
                    End If
                End If

                ' Because a default was filled in above, g_ax9workingDir is non-empty at this
                ' point, and the Else branch hands it to x9qobj.
                If VBG.g_ax9workingDir.Length = 0 Then
                    workingDirectory = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                    x9qobj.WorkingDirectory = ""
                Else
                    workingDirectory = VBG.g_ax9workingDir
                    x9qobj.WorkingDirectory = workingDirectory
                End If
                ' fileType is reused here to hold the status text.
                fileType = "Correcting X9.37 File Bad Characters ..."
                T_QualifierStatus.Text = fileType
                T_QualifierStatus.BackColor = Color.White
                T_QualifierStatus.ForeColor = Color.Black

                Dim FileSource As String = T_Filename.Text
                Dim strStatus As String = ""
                Dim strCorrectorDest As String = ""
                Dim pickFilename As String = ""
                QualifierGo.Enabled = False
                CorrectorGoAll.Enabled = False
                CorrectorGoBadChar.Enabled = False
                ' Setting the operation code before the long call is what makes CheckForActivity
                ' turn away a second start while the progress dialog keeps the form responsive.
                ' The three disabled buttons block the same re-entry from the UI. Both are
                ' restored after BadCharCorrection returns or throws.
                g_nActiveOperation = ACT_CORRECT
                ' Both globals are already non-empty by now, so normally only the Else branch
                ' runs.
                If (VBG.g_ax9resultsDir.Length = 0) Then
                    If (VBG.g_ax9workingDir.Length = 0) Then
                        workingDirectory = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                    Else
                        workingDirectory = VBG.g_ax9workingDir
                    End If
                    VBG.g_ax9resultsDir = Path.GetDirectoryName(T_Filename.Text) & "\Results"
                Else
                    resultsDirectory = VBG.g_ax9resultsDir
                End If

                strFile = T_Filename.Text
                pickFilename = VBG.g_PickFile

                ' Points x9qobj at this run's files and clears the report and analysis file names.
                ' If setting DestinationFile throws, an empty destination is set instead of
                ' aborting.
                x9qobj.WorkingDirectory = workingDirectory
                Try
                    x9qobj.DestinationFile = T_CorrectorDest.Text
                Catch
                    x9qobj.DestinationFile = ""
                End Try
                x9qobj.PickFile = pickFilename        'required for pick-field checks
                x9qobj.ReportFile = ""
                x9qobj.AnalysisFile = ""
                ' The record settings are applied after the file properties are set and before
                ' progress reporting starts.
                nInitObjectRec61and68Settings()
                ' The dialog is owned by the form, primed with a zero progress call, and shown
                ' modeless. The library's own dialog is switched off, and progressFunc becomes the
                ' callback that draws BadCharCorrection's progress.
                Dim frmPB As ProgressDialog = New ProgressDialog(x9qobj)
                frmPB.progressFunc(0, 0, "")
                frmPB.Show(Me) 'displays dialog and keeps focus in parent form.
                frmPB.Refresh()
                x9qobj.ShowProgressDialog = False
                x9qobj.ProgressCallback = AddressOf frmPB.progressFunc      'assign Progress bar callback
                Me.Cursor = Cursors.WaitCursor
                ' This blocking call returns an integer code, and that code picks one of the
                ' branches below.
                result = x9qobj.BadCharCorrection(FileSource)
                Me.Cursor = Cursors.Default
                ' On the normal path the dialog is closed and the buttons come back right after
                ' the call. The outer Catch restores the buttons and the operation code if
                ' anything throws.
                frmPB.Close()
                frmPB.Dispose()
                CorrectorGoAll.Enabled = True
                QualifierGo.Enabled = True
                CorrectorGoBadChar.Enabled = True
                ' A result of 0 means nothing needed correcting. The status turns green and both
                ' result flags are set.
                If result = 0 Then
                    strStatus =
                        "There were no bad characters to correct."
                    T_QualifierStatus.Text = strStatus
                    T_QualifierStatus.BackColor = Color.LightGreen
                    MessageBox.Show("Completed successfully.", "X9.37 Correct Bad Characters")
                    If strMsg.Length > 0 Then
                        MessageBox.Show(strMsg, "X9.37 Correct Bad Characters Report")
                    End If
                    g_nActiveQualifierResult = 1
                    g_nActiveCorrectorResult = 1
                ElseIf result = X9Result.InvalidCharsInSourceFile Then
                    strStatus =
                        "All bad characters were converted to asterisks."
                    T_QualifierStatus.Text = strStatus
                    T_QualifierStatus.BackColor = Color.LightGreen
                    MessageBox.Show("Completed successfully.", "X9.37 Correct Bad Characters")
                    If strMsg.Length > 0 Then
                        MessageBox.Show(strMsg, "X9.37 Correct Bad Characters Report")
                    End If
                ElseIf result = X9Result.X91_conversion_error_unable_to_balance_but_complete Or result = X9Result.X91_conversion_success_with_nonprintable_bad_data_in_field_removed Or result = X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding Or result = X9Result.X91_conversion_error_unable_to_balance_and_incomplete Then
                    strStatus =
                        "Correction was successful with some issues."
                    If result = X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding Then
                        strStatus = "Conversion was successful but destination file may not " _
                            + "conform."
                    ElseIf result = X9Result.X91_conversion_error_unable_to_balance_but_complete Then
                        strStatus = "Conversion was successful but destination file may not " _
                            + "balance."
                    ElseIf result = X9Result.X91_conversion_error_unable_to_balance_and_incomplete Then
                        strStatus = "Conversion was successful but destination file may not " _
                            + "balance."
                    ElseIf result = X9Result.X91_conversion_success_with_nonprintable_bad_data_in_field_removed Then
                        strStatus = "Conversion was successful but destination file may not " _
                            + "print."
                    End If
                    T_QualifierStatus.Text = strStatus
                    T_QualifierStatus.BackColor = Color.LightYellow
                    ' GetMessage is given the result code and strStatus to fill with that code's
                    ' text.
                    x9qobj.GetMessage(result, strStatus)
                    If result = X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding Then
                        strStatus = "May not conform to Annex F and/or X9.100-181."
                    End If
                    MessageBox.Show("Completed successfully.", "X9.37 Correct All")
                    If strMsg.Length > 0 Then
                        MessageBox.Show(strMsg, "X9.37 Correct Bad Characters")
                    End If
                Else
                    ' Any other code counts as a failure. GetMessage supplies the text for the
                    ' code, which appears in the status field and in the warning box.
                    x9qobj.GetMessage(result, strStatus)
                    T_QualifierStatus.Text = strStatus
                    T_QualifierStatus.BackColor = Color.White
                    T_QualifierStatus.ForeColor = Color.Black
                    MessageBox.Show(
                        "The Correct Bad Characters operation experienced the following AX9Lib " +
                        "problem: " + strStatus, "X9.37 Correct Bad Characters Failed",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    If strMsg.Length > 0 Then
                        MessageBox.Show(strMsg, "X9.37 Correct Bad Characters Failed")
                    End If
                End If
                ' After any branch of a run, both result flags are set to 1 and the TIFF
                ' correction flag is cleared, recording that this file has been corrected.
                g_nActiveQualifierResult = 1
                g_nActiveCorrectorResult = 1
                g_nActiveCorrectTIFFResult = 0
            Else
                If T_Filename.Text.Length = 0 Then
                    MessageBox.Show("The source filename has not been selected", "X9.37 Correct Bad Characters")
                ElseIf T_CorrectorDest.Text.Length = 0 Then
                    MessageBox.Show("The destination filename has not been selected", "X9.37 Correct Bad Characters")
                End If
                g_nActiveCorrectorResult = 0
                g_nActiveQualifierResult = 0
                g_nActiveCorrectTIFFResult = 0
                T_QualifierStatus.Text = ""
                T_QualifierStatus.BackColor = Color.White
                T_QualifierStatus.ForeColor = Color.Black

            End If
            ' Resetting to ACT_NONE lets CheckForActivity accept the next operation; the Catch
            ' below does the same.
            g_nActiveOperation = ACT_NONE
        Catch ex As Exception
            ' Any exception puts the form back in its idle state: default cursor, no active
            ' operation and re-enabled buttons, before the message is shown.
            Cursor = Cursors.Default
            g_nActiveOperation = ACT_NONE
            CorrectorGoAll.Enabled = True
            QualifierGo.Enabled = True
            CorrectorGoBadChar.Enabled = True
            MessageBox.Show("Error. " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' A right-click with help enabled opens X9Qualifier.chm from the startup folder at the
    ''' "Correct Bad Characters" keyword. Other buttons, or help disabled, do nothing here.
    ''' </summary>
    Private Sub CorrectorGoBadChar_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles CorrectorGoBadChar.MouseDown
        ' The HelpProvider only carries the help file path passed to Help.ShowHelp.
        Dim hlp As New HelpProvider
        If g_nActiveHelpEnable <> 0 AndAlso e.Button = MouseButtons.Right Then
            Dim rootStartup As String
            rootStartup = Application.StartupPath.ToString
            hlp.HelpNamespace = rootStartup & "\X9Qualifier.chm"
            Help.ShowHelp(Me, hlp.HelpNamespace, HelpNavigator.KeywordIndex, "Correct Bad Characters")
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Works like the bad-character help handler but opens the "Correct MICR" keyword.
    ''' </summary>
    Private Sub CorrectMICR_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles CorrectorMicrGo.MouseDown
        Dim hlp As New HelpProvider
        If g_nActiveHelpEnable <> 0 AndAlso e.Button = MouseButtons.Right Then
            Dim rootStartup As String
            rootStartup = Application.StartupPath.ToString
            hlp.HelpNamespace = rootStartup & "\X9Qualifier.chm"
            Help.ShowHelp(Me, hlp.HelpNamespace, HelpNavigator.KeywordIndex, "Correct MICR")
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Lets the user choose the MICR correction destination, starting from the folder and file name
    ''' currently in T_CorrectMicrDest.
    ''' </summary>
    Private Sub DestinationCorrectMicrFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DestinationCorrectMicrFile.Click
        Dim directoryName As String = ""
        Try
            g_sfdSelectCorrectorMicrDialog.Title = "Select Destination File"
            ' All three filter entries use *.*, so switching filters never hides files.
            g_sfdSelectCorrectorMicrDialog.Filter = "937 Files|*.*|CSV Files|*.*|All Files|*.*"
            g_sfdSelectCorrectorMicrDialog.CreatePrompt = True
            g_sfdSelectCorrectorMicrDialog.OverwritePrompt = True
            ' GetDirectoryName can throw on a malformed path; in that case InitialDirectory keeps
            ' its previous value.
            Try
                directoryName = Path.GetDirectoryName(T_CorrectMicrDest.Text)
                g_sfdSelectCorrectorMicrDialog.InitialDirectory = directoryName
            Catch
                directoryName = ""
            End Try
            ' directoryName is reused to hold the file name part, which pre-fills the dialog.
            directoryName = Path.GetFileName(T_CorrectMicrDest.Text)
            g_sfdSelectCorrectorMicrDialog.FileName = directoryName
            ' Only OK updates the text box; Cancel keeps the previous destination.
            If g_sfdSelectCorrectorMicrDialog.ShowDialog() = DialogResult.OK Then
                T_CorrectMicrDest.Text = g_sfdSelectCorrectorMicrDialog.FileName
            End If
        Catch ex As Exception
            MessageBox.Show("Error. " + ex.Message)
        End Try
    End Sub
End Class
