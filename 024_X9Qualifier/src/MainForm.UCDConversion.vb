' Runs the form's convert-to-UCD action and the setup and debug-log menu items, all of which share
' the working directory held in VBG.g_ax9workingDir. The convert handler checks the source and
' destination text boxes, prepares the working and results directories and hands file names to the
' shared x9qobj. It then runs ConvertToUCD behind a progress dialog and turns the result code into
' status text, a colour and message boxes before copying results. The browse handlers only fill
' the text boxes that the convert handler reads. CheckWorkingDirectory and CleanWorkingDirectory
' expand the configured directory to a full path or fall back to an X9QTemp folder under the INI
' directory, and the debug-log items all use DebugLog.txt in that same directory, so it must be
' set first.
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Drawing

Imports MelsaRia.X9Lib
Imports MelsaRia.Tools

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

	''' <summary>
	''' Runs the conversion as one guarded sequence: busy check, reset of result flags, input and
	''' licence checks, directory preparation, the library call, result reporting, then copying
	''' results. Any exception that is not handled locally reaches the outer Catch and is shown as a
	''' plain error box.
	''' </summary>
	Private Sub B_ConvertToUCD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_ConvertToUCD.Click
		Dim nUCDReportLevel As Int32
		Dim nUCDVerificationCode As Int32
		Dim nUCDMatchCodeLevel As Int32
		Dim nUCDEncoding As Int32
		Dim nUCDByteOrder As Int32
		Dim nUCDBinaryByteOrder As Int32
		Dim nUCDRemoveControlFlag As Int32
		Dim nRC As Int32
		Dim nUCDNonConformingCount As Int32
		Dim sUCDMessage As String
		Dim strSummaryFilename As String
		Dim strSrcFilename As String
		Dim strDstFilename As String
		Dim strWorkingDirectory As String
		Dim strResultsDirectory As String
		Dim strExt As String
		Dim scratchFile As String
		Dim strCaption As String
		Dim strMessage As String

        Dim nOptionUCDSuspect As Integer
        ' Combo indexes are zero-based, so adding 1 turns the first entry into 1; an empty
        ' selection (-1) becomes 0. The TIFF byte order keeps the raw index, so its first entry
        ' stays 0.
        nUCDEncoding = (C_Encoding.SelectedIndex + 1)
        nUCDByteOrder = (C_ByteOrder.SelectedIndex + 1)
        nUCDBinaryByteOrder = C_TIFFByteOrder.SelectedIndex

        ' 0 - Generate suspect file for XML1 DTD check only
        ' 1 - Generate suspect files for NON-BINARY content corrections
        ' 2 - Generate suspect files for NON-BINARY and BINARY content corrections
        ' 3 - Generate suspect files for NON-BINARY and BINARY and NISTSCORE content corrections

        nUCDReportLevel = 0  ' 0 - Suppress report messages, 1 - Display report messages
        nUCDVerificationCode = 0
        nUCDNonConformingCount = 0
        nUCDMatchCodeLevel = 1

        ' This restricts the match code processing to only NIST SCORE files
        ' 1 - change "Personal Check" to "Personal Business" and a valid payee is found
        ' 2 - change "C" to "D"
        ' 3 - change "D" to "C"

        nUCDRemoveControlFlag = 1
        strSummaryFilename = ""

        nOptionUCDSuspect = 0
        sUCDMessage = ""
        Try
            ' A positive return from CheckForActivity ends the handler before any flag, status or
            ' file is touched.
            nRC = CheckForActivity("Convert to UCD")
            If nRC > 0 Then Exit Sub

            ' Every result flag is cleared, so a result from an earlier operation cannot be
            ' reported while this one runs or after it fails its checks.
            g_nActiveOperation = ACT_NONE
            x9qobj.ProgressStatus = X9ProgressStatus.X9_STATUS_UNKNOWN
            g_nActiveCorrectorResult = 0
            g_nActiveQualifierResult = 0
            g_nActiveCorrectTIFFResult = 0
            g_nActiveConversionResult = 0
            g_nActiveAnalysisResult = 0

            T_QualifierStatus.Text = ""
            T_QualifierStatus.BackColor = Color.White
            T_QualifierStatus.ForeColor = Color.Black

            ' Only an empty box is refused here; a path that does not exist is not checked and is
            ' left to the library call.
            If T_SourceConvertToUCD.Text.Length = 0 Then
                MessageBox.Show("The source filename has not been selected.", "Convert to UCD")
                Exit Sub
            End If

            If T_DestinationConvertToUCD.Text.Length = 0 Then
                MessageBox.Show("The destination filename has not been selected.", "Convert to UCD")
                Exit Sub
            End If

            ' The licence check comes after the path checks, so missing paths are reported before
            ' the demo message.
            If g_nActiveLicenseFlag = 0 Then
                DemoOnlyMessage("Convert to UCD")
                Exit Sub
            End If

            ' The test matches exactly two spellings: ".TIF" and ".tif" are refused, while ".Tif"
            ' or ".tiff" pass through.
            strExt = Path.GetExtension(T_SourceConvertToUCD.Text)
            If (strExt = ".TIF") Or (strExt = ".tif") Then
                MessageBox.Show("Convert to UCD cannot be run on TIFF source files.", "Convert to UCD")
                Exit Sub
            End If

            ' With no configured working directory, the library is given an empty WorkingDirectory
            ' and the local path comes from the main T_Filename box, not the UCD source box; for
            ' example "C:\Data\in.x9" gives "C:\Data\Images".
            If VBG.g_ax9workingDir.Length() = 0 Then
                strWorkingDirectory = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                x9qobj.WorkingDirectory = ""
            Else
                strWorkingDirectory = VBG.g_ax9workingDir
                x9qobj.WorkingDirectory = strWorkingDirectory
            End If
            ' A configured working directory that is missing is created here, and if creation
            ' throws the run stops with a warning.
            If VBG.g_ax9workingDir.Length() > 0 Then
                strWorkingDirectory = VBG.g_ax9workingDir
                If Not Directory.Exists(strWorkingDirectory) Then
                    Try
                        Directory.CreateDirectory(strWorkingDirectory)
                    Catch
                        MessageBox.Show(String.Format("The working directory specified does not exist. Reenter a new value in the Files Setup tab and try again."), "Convert To UCD", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End Try
                End If
            End If

            ' An empty results directory is stored permanently in VBG as a Results folder beside
            ' the UCD source, so later runs keep it even if the source changes; for example
            ' "D:\In\a.937" gives "D:\In\Results".
            If VBG.g_ax9resultsDir.Length() = 0 Then
                VBG.g_ax9resultsDir = Path.GetDirectoryName(T_SourceConvertToUCD.Text) & "\Results"
            End If
            If VBG.g_ax9resultsDir.Length() > 0 Then
                strResultsDirectory = VBG.g_ax9resultsDir
                If Not Directory.Exists(strResultsDirectory) Then
                    Try
                        Directory.CreateDirectory(strResultsDirectory)
                    Catch
                        MessageBox.Show(String.Format("The results directory specified does not exist. Reenter a new value in the Files Setup tab and try again."), "Convert To UCD", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End Try
                End If
            End If
            ' The old destination is deleted before the conversion, so a locked file is reported
            ' here instead of failing inside the library.
            If File.Exists(T_DestinationConvertToUCD.Text) Then
                Try
                    File.Delete(T_DestinationConvertToUCD.Text)
                Catch
                    MessageBox.Show(String.Format("Unable to delete UCD destination filename: ") & T_DestinationConvertToUCD.Text & ". The file may be in use by another program.", "Convert To UCD", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End Try
            End If

            strMessage = "Converting X9.37 File to UCD 187 ..."
            T_QualifierStatus.Text = strMessage
            T_QualifierStatus.BackColor = Color.White
            T_QualifierStatus.ForeColor = Color.Black

            strSrcFilename = T_SourceConvertToUCD.Text
            ' The qualifier and corrector buttons stay disabled while the shared x9qobj is busy;
            ' the Finally below re-enables them whether the call returns or throws.
            QualifierGo.Enabled = False
            CorrectorGoAll.Enabled = False
            CorrectorGoBadChar.Enabled = False

            ' The operation marker stays ACT_CONVERT until reporting is finished, or until the
            ' library call throws.
            g_nActiveOperation = ACT_CONVERT

            ' If assigning DestinationFile throws, the library gets an empty destination and the
            ' run continues.
            Try
                x9qobj.DestinationFile = T_DestinationConvertToUCD.Text
            Catch
                x9qobj.DestinationFile = ""
            End Try
            BuildSuspectsFilename()
            BuildReportFilename()

            ' Pick, report and analysis paths are copied from VBG on every run, so a change in the
            ' settings dialogs takes effect on the next conversion.
            x9qobj.PickFile = VBG.g_PickFile
            x9qobj.ReportFile = VBG.g_ReportFile
            x9qobj.AnalysisFile = VBG.g_AnalysisFile
            ' The dialog is primed with zero values and shown modeless before the call. The
            ' library's own progress dialog is turned off and its callback points to progressFunc,
            ' so progress appears in this form-owned dialog.
            Dim pDialog As ProgressDialog = New ProgressDialog(x9qobj)
            pDialog.progressFunc(0, 0, "")
            pDialog.Show(Me)
            pDialog.Refresh()
            x9qobj.ShowProgressDialog = False
            x9qobj.ProgressCallback = AddressOf pDialog.progressFunc
            Cursor = Cursors.WaitCursor()
            ' On a throw, the Catch resets the operation marker and rethrows after the Finally
            ' cleanup, so the outer Catch shows the error and none of the result reporting below
            ' runs.
            Try
                nRC = x9qobj.ConvertToUCD(strSrcFilename)
            Catch
                g_nActiveOperation = ACT_NONE
                Throw
            Finally
                Cursor = Cursors.Default
                pDialog.Close()
                pDialog.Dispose()

                CorrectorGoAll.Enabled = True
                QualifierGo.Enabled = True
                CorrectorGoBadChar.Enabled = True
            End Try

            ' Results fall into three bands. Normal completion gives a green status. Four listed
            ' warning codes give a yellow status with a reason-specific line. Any other code is
            ' treated as a failure and uses the library's message text.
            If nRC = X9Result.X9_RESULT_NORMAL_COMPLETION Then
                strMessage = "Conversion was successful."
                T_QualifierStatus.Text = strMessage
                T_QualifierStatus.BackColor = Color.LightGreen
                MessageBox.Show("Completed successfully.", "Convert To UCD")
                If nUCDNonConformingCount > 0 Then MessageBox.Show(sUCDMessage, "Convert To UCD Report")
            ElseIf nRC = X9Result.X91_conversion_error_unable_to_balance_but_complete Or nRC = X9Result.X91_conversion_success_with_nonprintable_bad_data_in_field_removed Or nRC = X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding Or nRC = X9Result.X91_conversion_error_unable_to_balance_and_incomplete Then
                strMessage = "Conversion was successful with some issues."
                If nRC = X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding Then
                    strMessage = "Conversion was successful but destination file may not conform."
                ElseIf nRC = X9Result.X91_conversion_error_unable_to_balance_but_complete Then
                    strMessage = "Conversion was successful but destination file may not balance."
                ElseIf nRC = X9Result.X91_conversion_error_unable_to_balance_and_incomplete Then
                    strMessage = "Conversion was successful but destination file may not balance."
                ElseIf nRC = X9Result.X91_conversion_success_with_nonprintable_bad_data_in_field_removed Then
                    strMessage = "Conversion was successful but destination file may not print."
                End If
                T_QualifierStatus.Text = strMessage
                T_QualifierStatus.BackColor = Color.LightYellow
                x9qobj.GetMessage(nRC, strMessage)
                If nRC = X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding Then
                    strMessage = "May not conform to Annex F and/or X9.100-181."
                End If
                MessageBox.Show("Completed successfully. " & strMessage, "Convert To UCD")
                If nUCDNonConformingCount > 0 Then MessageBox.Show(sUCDMessage, "Convert to UCD Report")
            Else
                ' strMessage is handed to GetMessage for the text of nRC, and whatever it holds
                ' afterwards appears in both the status box and the warning box.
                x9qobj.GetMessage(nRC, strMessage)
                T_QualifierStatus.Text = strMessage
                T_QualifierStatus.BackColor = Color.White
                T_QualifierStatus.ForeColor = Color.Black
                MessageBox.Show("The Convert to UCD operation experienced the following AX9Lib problem: " & strMessage, "Convert To UCD Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                If sUCDMessage.Length > 0 Then MessageBox.Show(sUCDMessage, "Convert To UCD Failed")
            End If
            ' After any outcome that does not throw, failure included, the conversion becomes the
            ' only recorded result: its flag is set to 1 and the other flags and the last
            ' non-conforming count are cleared.
            g_nActiveConversionResult = 1
            g_nActiveCorrectorResult = 0
            g_nLastNonConformingCount = 0
            g_nActiveQualifierResult = 0
            g_nActiveCorrectTIFFResult = 0
            g_nActiveAnalysisResult = 0
            ' Results are copied only when the licence flag is non-zero; otherwise the conversion
            ' flag is cleared again.
            If g_nActiveLicenseFlag > 0 Then
                CopyResultsFiles()
            Else
                g_nActiveConversionResult = 0
            End If
            ' The summary file is named after the main T_Filename, not the UCD source. With a
            ' results directory "R:\Out" and T_Filename "C:\x\f.937", it becomes
            ' "R:\Out\f.937.sum". With no results directory, it goes to the working or Images
            ' directory, and a Results folder beside T_Filename is stored in VBG.
            If nUCDNonConformingCount > 0 Then
                If VBG.g_ax9resultsDir.Length() = 0 Then
                    If VBG.g_ax9workingDir.Length() = 0 Then
                        strWorkingDirectory = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                    Else
                        strWorkingDirectory = VBG.g_ax9workingDir
                    End If
                    VBG.g_ax9resultsDir = Path.GetDirectoryName(T_Filename.Text) & "\Results"
                Else
                    strWorkingDirectory = VBG.g_ax9resultsDir
                End If
                strSummaryFilename = strWorkingDirectory & "\" & Path.GetFileName(T_Filename.Text) & ".sum"
                Try
                    ' Deleting first means Binary-mode FileOpen starts from an empty file instead
                    ' of writing over old bytes. File.Delete does not throw when the file is
                    ' absent.
                    System.IO.File.Delete(strSummaryFilename)
                    FileOpen(1, strSummaryFilename, OpenMode.Binary)
                    FilePut(1, sUCDMessage)
                    FileClose(1)
                Catch
                    MessageBox.Show("There was a problem creating the summary file.", "Convert To UCD")
                End Try
            End If
            ' The operation marker returns to ACT_NONE only after reporting, copying and the
            ' summary file are done.
            g_nActiveOperation = ACT_NONE

        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the shared open-file dialog at the current source path. If the text is not a usable
    ''' path, the inner Catch keeps the dialog's previous directory and name instead of failing.
    ''' </summary>
    Private Sub SourceConvertToUCD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_SourceConvertToUCD.Click
        Dim strFilename As String = ""

        Try
            g_ofdSelectSourceDialog.Title = "Select Source File"
            ' Both filter entries match *.*, so the choice changes only the label.
            g_ofdSelectSourceDialog.Filter = "937 Files|*.*|All Files|*.*"
            Try
                strFilename = Path.GetDirectoryName(T_SourceConvertToUCD.Text)
                g_ofdSelectSourceDialog.InitialDirectory = strFilename
                strFilename = Path.GetFileName(T_SourceConvertToUCD.Text)
                g_ofdSelectSourceDialog.FileName = strFilename
            Catch
                strFilename = ""
            End Try
            If g_ofdSelectSourceDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                T_SourceConvertToUCD.Text = g_ofdSelectSourceDialog.FileName
            End If

            ' These resets sit outside the If, so result flags and the status box are cleared even
            ' when the dialog is cancelled.
            g_nActiveQualifierResult = 0
            g_nActiveCorrectorResult = 0
            g_nActiveCorrectTIFFResult = 0
            g_nActiveConversionResult = 0
            g_nActiveAnalysisResult = 0

            T_QualifierStatus.Text = ""
            T_QualifierStatus.BackColor = Color.White
            T_QualifierStatus.ForeColor = Color.Black
        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try
    End Sub

	''' <summary>
	''' Uses the shared save dialog with create and overwrite prompts. Only the directory lookup is
	''' inside the inner Try, so a failure from GetFileName reaches the outer Catch and the dialog
	''' is not shown.
	''' </summary>
	Private Sub DestinationConvertToUCD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_DestinationConvertToUCD.Click
		Dim strFilename As String = ""

		g_sfdSelectCorrectorDialog.Title = "Select UCD Destination File"
		' All three filter entries match *.*, so the choice changes only the label.
		g_sfdSelectCorrectorDialog.Filter = "937 Files|*.*|CSV Files|*.*|All Files|*.*"
		g_sfdSelectCorrectorDialog.CreatePrompt = True
		g_sfdSelectCorrectorDialog.OverwritePrompt = True

		Try
			Try
				strFilename = Path.GetDirectoryName(T_DestinationConvertToUCD.Text)
				g_sfdSelectCorrectorDialog.InitialDirectory = strFilename
			Catch
				strFilename = ""
			End Try
			strFilename = Path.GetFileName(T_DestinationConvertToUCD.Text)
			g_sfdSelectCorrectorDialog.FileName = strFilename
			If g_sfdSelectCorrectorDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
				T_DestinationConvertToUCD.Text = g_sfdSelectCorrectorDialog.FileName
			End If
		Catch ex As Exception
			MessageBox.Show("Error. " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Hands VBG to ViewFileSetupDialog.Display; any exception from the dialog is shown as an error
	''' box.
	''' </summary>
	Private Sub MenuSetupViewerApplications_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuSetupViewerApplications.Click

		Try
			Dim ViewDialog As ViewFileSetupDialog = New ViewFileSetupDialog
			ViewDialog.Display(VBG)
		Catch ex As Exception
			MessageBox.Show("Error. " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' The working directory string is compared before and after the dialog, and the suspects,
	''' report and analysis names are rebuilt only when it changed; an identical string leaves them
	''' untouched.
	''' </summary>
	Private Sub MenuSetupFolderFileDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuSetupFolderFileDefault.Click

		Dim strWorkingDirectory As String

		Try
			Dim SetupDialog As DefaultSettingsDialog = New DefaultSettingsDialog
			strWorkingDirectory = VBG.g_ax9workingDir
			SetupDialog.ViewDialog(VBG)
			If strWorkingDirectory <> VBG.g_ax9workingDir Then
				BuildSuspectsFilename()
				BuildReportFilename()
				BuildAnalysisFilename()
			End If
		Catch ex As Exception
			MessageBox.Show("Error. " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Returns 0 to proceed and 1 when the user cancels the prompt or, with messages enabled,
	''' directory creation fails. With messages disabled, a creation failure still returns 0 and
	''' leaves VBG unchanged. An empty or invalid configured path makes GetFullPath throw, which
	''' sets nLength to 0 and selects the fallback branch.
	''' </summary>
	Private Function CheckWorkingDirectory(ByVal nDisableMessages As Int32) As Int32
		Dim strMessage As String = ""
		Dim strFilename As String = ""
		Dim strINIDir As String = ""
		Dim nLength As Int32 = 0

		Try
			strMessage = System.IO.Path.GetFullPath(VBG.g_ax9workingDir)
			nLength = strMessage.Length
		Catch
			nLength = 0
		End Try
		' A length difference is how a relative path is detected and replaced by its full form;
		' for example "work" with current directory "C:\App" becomes "C:\App\work".
		If VBG.g_ax9workingDir.Length() > 0 And nLength > 0 Then
			If nLength <> VBG.g_ax9workingDir.Length() Then
				VBG.g_ax9workingDir = strMessage
			End If
			CheckWorkingDirectory = 0
		Else
			' The fallback is X9QTemp under g_nINIDirectory; for example "C:\Cfg" gives
			' "C:\Cfg\X9QTemp".
			strINIDir = g_nINIDirectory
			strFilename = My.Computer.FileSystem.CombinePath(strINIDir, "X9QTemp")
			strMessage = "It is required that a working directory be specified within the Setup menu - Folder and File Defaults dialog. "
			strMessage = strMessage & "X9 Qualifier uses the working directory to hold intermediate and result files during operations." & vbCrLf & vbCrLf
			strMessage = strMessage & "Press OK if you would like X9 Qualifier to use the following working directory: " & strFilename
			' A non-zero nDisableMessages skips the prompt, so the fallback is accepted silently.
			If nDisableMessages = 0 Then
				If MessageBox.Show(strMessage, "X9 Qualifier - Working Directory", MessageBoxButtons.OKCancel) <> Windows.Forms.DialogResult.OK Then
					CheckWorkingDirectory = 1
					Exit Function
				End If
			End If

			If Not Directory.Exists(strFilename) Then
				Try
					Directory.CreateDirectory(strFilename)
				Catch
					If nDisableMessages = 0 Then
						strMessage = String.Format("There was a problem creating the working directory. Reenter a new value using the Setup menu and try again.")
						MessageBox.Show(strMessage, "X9 Qualifier", MessageBoxButtons.OK, MessageBoxIcon.Warning)
						CheckWorkingDirectory = 1
						Exit Function
					Else
						CheckWorkingDirectory = 0
						Exit Function
					End If
				End Try
			End If
			' The fallback is stored in both VBG and FIO.s_WorkingDirectory, whereas the
			' configured-path branch above updates only VBG.
			VBG.g_ax9workingDir = strFilename
			FIO.s_WorkingDirectory = VBG.g_ax9workingDir
			CheckWorkingDirectory = 0
		End If
	End Function

    ''' <summary>
    ''' strTitle is only read and serves as the caption of every prompt and warning. A usable
    ''' configured path is erased only on a Yes answer; otherwise the X9QTemp fallback is created
    ''' or, if it already exists, offered for erasing.
    ''' </summary>
    Private Sub CleanWorkingDirectory(ByRef strTitle As String)
        Dim strDirectory As String = ""
        Dim strMessage As String = ""
        Dim strINIDir As String = ""
        Dim nLength As Int32 = 0

        Try
            strMessage = System.IO.Path.GetFullPath(VBG.g_ax9workingDir)
            nLength = strMessage.Length
        Catch
            nLength = 0
        End Try
        ' Only the GetFullPath result is tested here, so an empty or invalid configured path
        ' always goes to the fallback branch.
        If nLength > 0 Then
            If nLength <> VBG.g_ax9workingDir.Length() Then
                VBG.g_ax9workingDir = strMessage
            End If
            strDirectory = VBG.g_ax9workingDir
            strMessage = "Do you want to erase the contents of the working directory: " & vbCr & strDirectory & "?"
            If MessageBox.Show(strMessage, strTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                strDirectory = VBG.g_ax9workingDir
                If Directory.Exists(strDirectory) Then
                    Try
                        ' The recursive delete removes the directory itself, so it is recreated
                        ' empty below; if the delete fails, the method stops and nothing is
                        ' recreated.
                        Directory.Delete(strDirectory, True)
                    Catch
                        MessageBox.Show(String.Format("Unable to delete main working directory."), strTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End Try
                End If
                If Not Directory.Exists(strDirectory) Then
                    Try
                        Directory.CreateDirectory(strDirectory)
                    Catch
                        MessageBox.Show(String.Format("Unable to recreate the main working directory."), strTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End Try
                End If
            End If
        Else
            ' A missing fallback folder is created without asking, since it holds nothing to
            ' erase; an existing one is erased only on a Yes answer.
            strINIDir = g_nINIDirectory
            strDirectory = My.Computer.FileSystem.CombinePath(strINIDir, "X9QTemp")
            If Not Directory.Exists(strDirectory) Then
                Try
                    Directory.CreateDirectory(strDirectory)
                Catch
                    strMessage = String.Format("There was a problem creating the working directory. Reenter a new value using the Setup tab and try again.")
                    MessageBox.Show(strMessage, strTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End Try
            Else
                strMessage = "Do you want to erase the contents of the working directory: " & vbCr & strDirectory & "?"
                If MessageBox.Show(strMessage, strTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    Try
                        Directory.Delete(strDirectory, True)
                    Catch
                        MessageBox.Show(String.Format("Unable to delete the existing working directory."), strTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End Try
                    Try
                        Directory.CreateDirectory(strDirectory)
                    Catch
                        MessageBox.Show(String.Format("Unable to recreate the main working directory."), strTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End Try
                End If
            End If
            ' Reached after creation, after a Yes with a successful delete and recreate, or after
            ' a No answer, so the fallback is stored in all three cases.
            VBG.g_ax9workingDir = strDirectory
            FIO.s_WorkingDirectory = VBG.g_ax9workingDir
        End If
    End Sub

    Private Sub MenuSetupCleanWorkingDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuSetupCleanWorkingDir.Click
        Dim strTitle As String = ""

        Try
            strTitle = "Clean Working Directory"
            ' The title is passed ByRef but only read, and it captions every dialog shown during
            ' cleaning.
            CleanWorkingDirectory(strTitle)
        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Logging can be enabled only with a configured, existing working directory; on either failure
    ''' the menu checks are forced back to the disabled state so they match the library.
    ''' </summary>
    Private Sub MenuEnableDebugLog_Click(sender As Object, e As EventArgs) Handles MenuEnableDebugLog.Click
        Try
            If VBG.g_ax9workingDir.Length() = 0 Then
                MessageBox.Show("There is no working directory specified. Use the Setup->Folder File Defaults menu item.", "Enable Debug Log")
                MenuEnableDebugLog.Checked = False
                MenuDisableDebugLog.Checked = True
                Exit Sub
            End If
            If Not Directory.Exists(VBG.g_ax9workingDir) Then
                MessageBox.Show("The working directory does not exist. Perform an operation and try again.", "Enable Debug Log", MessageBoxButtons.OK, MessageBoxIcon.Error)
                MenuEnableDebugLog.Checked = False
                MenuDisableDebugLog.Checked = True
                Exit Sub
            End If
            ' The log always lives as DebugLog.txt directly in the working directory, and the view
            ' and clear items rebuild the same path.
            Dim strDebugLogFilename As String = My.Computer.FileSystem.CombinePath(VBG.g_ax9workingDir, "DebugLog.txt")
            x9qobj.LogFile = strDebugLogFilename
            x9qobj.EnableVerboseLogging = True
            MenuEnableDebugLog.Checked = True
            MenuDisableDebugLog.Checked = False
        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same directory checks as enabling, and any failure still leaves the menu showing
    ''' logging as disabled.
    ''' </summary>
    Private Sub MenuDisableDebugLog_Click(sender As Object, e As EventArgs) Handles MenuDisableDebugLog.Click
        Try
            If VBG.g_ax9workingDir.Length() = 0 Then
                MessageBox.Show("There is no working directory specified. Use the Setup->Folder File Defaults menu item.", "Disable Debug Log")
                MenuEnableDebugLog.Checked = False
                MenuDisableDebugLog.Checked = True
                Exit Sub
            End If
            If Not Directory.Exists(VBG.g_ax9workingDir) Then
                MessageBox.Show("The working directory does not exist. Perform an operation and try again.", "Disable Debug Log", MessageBoxButtons.OK, MessageBoxIcon.Error)
                MenuEnableDebugLog.Checked = False
                MenuDisableDebugLog.Checked = True
                Exit Sub
            End If
            Dim strDebugLogFilename As String = My.Computer.FileSystem.CombinePath(VBG.g_ax9workingDir, "DebugLog.txt")
            ' An empty LogFile together with verbose logging off stops the library from writing
            ' the log; the existing file is left in place.
            x9qobj.LogFile = ""
            x9qobj.EnableVerboseLogging = False
            MenuEnableDebugLog.Checked = False
            MenuDisableDebugLog.Checked = True
        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Viewing requires the Enable item to be checked, a configured working directory and an
    ''' existing log file, in that order; each failure ends the handler with its own message.
    ''' </summary>
    Private Sub MenuViewDebugLog_Click(sender As Object, e As EventArgs) Handles MenuViewDebugLog.Click
        Try
            Dim strDebugLogFilename As String
            Dim strCommand As String
            Dim strMsg As String

            If Not MenuEnableDebugLog.Checked Then
                MessageBox.Show("The Debug Log is not enabled. Enable the log and try again.", "View Debug Log", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            If VBG.g_ax9workingDir.Length() = 0 Then
                MessageBox.Show("There is no working directory specified. Use the Setup->Folder File Defaults menu item.", "View Debug Log")
                Exit Sub
            End If

            strDebugLogFilename = My.Computer.FileSystem.CombinePath(VBG.g_ax9workingDir, "DebugLog.txt")

            If Not File.Exists(strDebugLogFilename) Then
                MessageBox.Show("The Debug Log does not have any data. Perform an operation and try again.", "View Debug Log", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' Both the viewer and the log path are wrapped in quotes so paths with spaces survive
            ' Shell; for example, the viewer "C:\Tools\ed.exe" and log "D:\W\DebugLog.txt" produce
            ' "C:\Tools\ed.exe" "D:\W\DebugLog.txt", each part quoted.
            strCommand = """" & VBG.g_strTextViewer & """ """ & strDebugLogFilename & """"
            strMsg = "Now calling the text file viewer using the following options" & vbCrLf
            ' The command is written through the library's logger before launching, so the log
            ' records which viewer was started.
            x9qobj.LogMessage(strMsg)
            x9qobj.LogMessage(strCommand)

            Try
                ' A failure to start the viewer is reported as the viewer being unavailable, not
                ' as a general error.
                Call Shell(strCommand, AppWinStyle.NormalFocus)
            Catch ex As Exception
                MessageBox.Show("The Debug Log viewer application was not available.", "View Debug Log")
            End Try

            Exit Sub
        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes only DebugLog.txt in the working directory and leaves the logging settings and menu
    ''' checks as they are; a missing file is not an error.
    ''' </summary>
    Private Sub MenuClearDebugLog_Click(sender As Object, e As EventArgs) Handles MenuClearDebugLog.Click
        Try
            If VBG.g_ax9workingDir.Length() = 0 Then
                MessageBox.Show("There is no working directory specified. Use the Setup->Folder File Defaults menu item.", "View Debug Log")
                Exit Sub
            End If

            Dim strDebugLogFilename As String
            strDebugLogFilename = My.Computer.FileSystem.CombinePath(VBG.g_ax9workingDir, "DebugLog.txt")

            If File.Exists(strDebugLogFilename) Then
                Try
                    File.Delete(strDebugLogFilename)
                Catch
                    MessageBox.Show(String.Format("There was a problem deleting the Debug Log file."), "Clear Debug Log File Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End Try
            End If
        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try
    End Sub



End Class
