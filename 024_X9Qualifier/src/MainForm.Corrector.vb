' Drives the X9.37 "Correct All" flow and the "View Source" menu for the main form, both through
' the shared x9qobj qualifier object and the VBG path settings. Correct All checks the licence
' flags, requires a prior qualifier run, prepares the working and results directories, and may
' first strip non-correctable items into a temporary copy before converting. The conversion result
' decides the status colour and messages, and then the shared g_n* result flags are reset so the
' user must test again. View Source picks the source path from the selected tab and launches an
' external viewer chosen by file extension.
Imports System.IO
Imports MelsaRia.X9Lib
Imports MelsaRia.Tools

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Correct All needs both source and destination names, a licensed machine and a finished
    ''' qualifier run (g_nActiveQualifierResult non-zero). Every exit after the buttons are disabled
    ''' must re-enable QualifierGo, CorrectorGoAll and CorrectorGoBadChar and set g_nActiveOperation
    ''' back to ACT_NONE, or the form stays locked.
    ''' </summary>
    Private Sub CorrectorGoAll_Click(sender As Object, e As EventArgs) Handles CorrectorGoAll.Click
        Dim strZFSFilename As String
        Dim strTFSFilename As String
        Dim strNotCorrectableFile As String
        Dim lngFileSize As Long
        Dim strSRCE As String = ""
        Dim strWorkDir As String = ""
        Dim strTempWorkDir As String = ""
        Dim strSourceFileName As String = ""
        Dim nRetVal As Integer
        Dim strErrList As String = ""
        Dim strScreenListing As String = ""
        Dim strPickObjectFile As String
        Dim strNotCorrectableObjectFile As String
        Dim nFilesPresent As Integer = 0
        Dim nImageConvert As Integer
        Dim nRepairImages As Integer
        Dim nRecalcIQAMetric As Integer
        Dim strOutputDir As String
        Try
            strZFSFilename = ""
            strTFSFilename = ""
            strNotCorrectableFile = ""
            nFilesPresent = 0
            ' Combo indices are zero-based and the X9 enums start at 1, so index 0 maps to enum
            ' value 1.
            Dim epEncodingType As Integer = C_Encoding.SelectedIndex + 1
            Dim X937_BYTEORDER As Integer = C_ByteOrder.SelectedIndex + 1
            ' True only when the second TIFF byte-order entry (index 1) is selected; any other
            ' index gives False.
            Dim TIFF_BYTEORDER As Boolean = C_TIFFByteOrder.SelectedIndex = 1

            Dim errCount As Integer = 0

            'check for active user operations
            nRetVal = CheckForActivity("X9.37 Correct All")
            ' A positive result from CheckForActivity means another operation is running, so
            ' nothing here is touched.
            If nRetVal > 0 Then Exit Sub
            g_nActiveOperation = ACT_NONE
            x9qobj.ProgressStatus = X9ProgressStatus.InProgress
            'Make sure we have a source and destination file selected
            If T_Filename.Text.Length > 0 And T_CorrectorDest.Text.Length > 0 Then
                If (g_nActiveLicenseFlag = 0) Then 'demo mode banner
                    DemoOnlyMessage("X9.37 Correct All")
                    Exit Sub
                End If

                ' These thresholds are compared directly against the licence flag: below 2 blocks
                ' correction entirely, and below 8 blocks only the optional image convert and
                ' repair switches.
                If g_nZalleFenLicenseFlag < 2 Then
                    MessageBox.Show(String.Format("This computer is not licensed for X9.37 correction. Please contact GaldaLin sales for additional licenses."), "X9.37 Correct All", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                If g_nZalleFenLicenseFlag < 8 And B_ConvertImages.Checked Then
                    MessageBox.Show(String.Format("This computer is not licensed for the ZalleFen Image Convert function. Please contact GaldaLin sales for additional licenses or turn off Image Convert in the Correct Options tab."), "X9.37 Correct All", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
                If g_nZalleFenLicenseFlag < 8 And B_RepairImages.Checked Then
                    MessageBox.Show(String.Format("This computer is not licensed for the ZalleFen Image Repair function. Please contact GaldaLin sales for additional licenses or turn off Image Repair in the Correct Options tab."), "X9.37 Correct All", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                ' Correct All depends on the pick and non-conforming data left by the last Test
                ' File run; a zero result means that data is stale or absent.
                If g_nActiveQualifierResult = 0 Then
                    MessageBox.Show("Please press Test File to run the qualifier and then try Correct All again.", "X9.37 Correct All")
                    Exit Sub
                End If

                If (B_OpBadChars.Checked) Then
                    MessageBox.Show("Please uncheck the Bad Character Test Option, press Test File to run the qualifier and then try Correct Subset again.", "X9.37 Correct Subset")
                    Exit Sub
                End If

                ' The extension is compared only against ".TIF" and ".tif", so mixed-case forms
                ' such as ".Tif" pass this check.
                strZFSFilename = Path.GetExtension(T_Filename.Text)
                If strZFSFilename = ".TIF" Or strZFSFilename = ".tif" Then
                    MessageBox.Show("Correct All cannot be run on TIFF source files.", "X9.37 Correct All")
                    Exit Sub
                End If

                'ensure working directory exists
                If VBG.g_ax9workingDir.Length = 0 Then
                    VBG.g_ax9workingDir = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                End If
                If VBG.g_ax9workingDir.Length > 0 Then
                    strWorkDir = VBG.g_ax9workingDir
                    If Not Directory.Exists(strWorkDir) Then
                        Try
                            System.IO.Directory.CreateDirectory(strWorkDir)
                        Catch
                            MessageBox.Show(String.Format("The working directory specified does not exist. Enter a new value in the Files Setup tab and try again."), "X9.37 Correct All", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Exit Sub
                        End Try
                    End If
                End If
                'delete old destination file if it exists
                If System.IO.File.Exists(T_CorrectorDest.Text) Then
                    Try
                        System.IO.File.Delete(T_CorrectorDest.Text)
                    Catch
                        MessageBox.Show(String.Format("Unable to delete destination filename: ") & T_CorrectorDest.Text & ". The file may be in use by another program.", "X9.37 Correct All", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End Try
                End If

                'ensure Results directory exists
                If VBG.g_ax9resultsDir.Length = 0 Then
                    VBG.g_ax9resultsDir = Path.GetDirectoryName(T_Filename.Text) & "\Results"
                End If
                If VBG.g_ax9resultsDir.Length > 0 Then
                    strOutputDir = VBG.g_ax9resultsDir
                    If Not Directory.Exists(strOutputDir) Then
                        Try
                            System.IO.Directory.CreateDirectory(strOutputDir)
                        Catch
                            MessageBox.Show(String.Format("The results directory specified does not exist. Reenter a new value in the Files Setup tab and try again."), "X9.37 Correct All", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Exit Sub
                        End Try
                    End If
                End If
                If VBG.g_ax9workingDir.Length = 0 Then
                    strWorkDir = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                    x9qobj.WorkingDirectory = ""
                Else
                    strWorkDir = VBG.g_ax9workingDir
                    x9qobj.WorkingDirectory = strWorkDir
                End If
                strZFSFilename = "Converting X9.37 File ..."
                T_QualifierStatus.Text = strZFSFilename
                T_QualifierStatus.BackColor = Color.White
                T_QualifierStatus.ForeColor = Color.Black
                strSRCE = T_Filename.Text
                QualifierGo.Enabled = False
                CorrectorGoAll.Enabled = False
                CorrectorGoBadChar.Enabled = False

                ' 2 marks Correct All as running. It returns to 0 on cancel, on completion and
                ' on an error.
                g_nActiveOperation = ACT_CORRECT
                'move all non conforming items to a work directory
                If VBG.g_PickFile <> "" And g_nLastNonConformingCount <> 0 Then
                    If VBG.g_ax9resultsDir.Length = 0 Then
                        If VBG.g_ax9workingDir.Length = 0 Then
                            strOutputDir = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                        Else
                            strOutputDir = VBG.g_ax9workingDir
                        End If
                        VBG.g_ax9resultsDir = Path.GetDirectoryName(T_Filename.Text) & "\Results"
                    Else
                        strOutputDir = VBG.g_ax9resultsDir
                    End If
                    strSourceFileName = Path.GetFileName(T_Filename.Text)
                    strPickObjectFile = VBG.g_PickFile
                    x9qobj.WorkingDirectory = strWorkDir
                    x9qobj.DestinationFile = ""
                    ' Example: source C:\data\day1.937 with working directory C:\data\Images gives
                    ' C:\data\Images\day1.937_nc.lst.
                    strNotCorrectableFile = strWorkDir & "\" & strSourceFileName & "_nc.lst"
                    x9qobj.PickFile = strNotCorrectableFile
                    'Create list of all non-correctable items
                    nRetVal = x9qobj.CreateNotCorrectableList(strPickObjectFile)
                    ' A list longer than 3 bytes counts as holding at least one item; a shorter
                    ' file leaves nFilesPresent at 0 and the removal step is skipped.
                    lngFileSize = My.Computer.FileSystem.GetFileInfo(strNotCorrectableFile).Length
                    If lngFileSize > 3 Then nFilesPresent = 1
                End If
                If nFilesPresent > 0 Then
                    ' The removal step is offered only when g_DebugMode is positive. Outside debug
                    ' mode nFilesPresent is forced to 0, so the whole source file is converted
                    ' unchanged.
                    If VBG.g_DebugMode > 0 Then
                        nRetVal = MsgBox("The input X9.37 file may have non-correctable items. Would you like to delete all questionable items from the output file?", MsgBoxStyle.YesNoCancel, "X9.37 Correct All")
                        If nRetVal = MsgBoxResult.No Then
                            nFilesPresent = 0
                        ElseIf nRetVal = MsgBoxResult.Cancel Then
                            ' Cancel restores the cursor, status box, activity flag and all three
                            ' buttons before leaving, because they were disabled above.
                            Cursor = Cursors.Default
                            g_nActiveCorrectorResult = 0
                            T_QualifierStatus.Text = "Correct All operation canceled"
                            T_QualifierStatus.BackColor = Color.White
                            T_QualifierStatus.ForeColor = Color.Black
                            g_nActiveOperation = ACT_NONE
                            CorrectorGoAll.Enabled = True
                            QualifierGo.Enabled = True
                            CorrectorGoBadChar.Enabled = True
                            Exit Sub
                        End If
                    Else
                        nFilesPresent = 0
                    End If
                End If

                ' Removal path: ListCopy extracts the listed items into a side file, ListDelete
                ' removes them from a copy of the source, and the trimmed copy becomes the
                ' conversion input (strSRCE). The original source file is never modified.
                If nFilesPresent > 0 Then
                    'added 9/16/2014 for new correct all function
                    Me.Cursor = Cursors.WaitCursor
                    ' CreateDirectory errors are ignored; if the folder cannot be made, the later
                    ' copies into it throw and reach the outer handler.
                    strTempWorkDir = strWorkDir & "\WorkDir"
                    Try
                        My.Computer.FileSystem.CreateDirectory(strTempWorkDir)
                    Catch ex As Exception
                    End Try
                    g_nCorrectorDeletedItemResult = 0
                    ' The extracted items are kept beside the destination with "_del" before the
                    ' extension, e.g. C:\out\run.x9 gives C:\out\run_del.x9.
                    g_strCorrectorDeletedItemFilename = Path.GetDirectoryName(T_CorrectorDest.Text) & "\" & Path.GetFileNameWithoutExtension(T_CorrectorDest.Text) & "_del" & Path.GetExtension(T_CorrectorDest.Text)
                    x9qobj.WorkingDirectory = strTempWorkDir
                    x9qobj.DestinationFile = ""
                    nRetVal = x9qobj.ListCopy(T_Filename.Text, strNotCorrectableFile)
                    If nRetVal = 0 Then
                        ' ListCopy writes its output as "<source name>_COPY.937" in its working
                        ' directory, which is set to the temporary WorkDir just above.
                        strZFSFilename = strTempWorkDir & "\" & strSourceFileName & "_COPY.937"
                        Try
                            My.Computer.FileSystem.DeleteFile(g_strCorrectorDeletedItemFilename)
                        Catch ex As Exception

                        End Try
                        ' g_nCorrectorDeletedItemResult = 1 records that the deleted-items file
                        ' exists; the else branch clears its name so no stale path is used.
                        My.Computer.FileSystem.CopyFile(strZFSFilename, g_strCorrectorDeletedItemFilename)
                        g_nCorrectorDeletedItemResult = 1
                        g_nLastNonConformingCount = 1
                        g_nActiveQualifierResult = 0
                        g_nActiveCorrectTIFFResult = 0
                    Else
                        g_strCorrectorDeletedItemFilename = ""
                        g_nActiveCorrectorResult = 0
                        g_nActiveQualifierResult = 0
                        g_nActiveCorrectTIFFResult = 0
                    End If
                    strSourceFileName = Path.GetFileName(T_Filename.Text)
                    ' The source is copied into WorkDir so ListDelete works on a copy. With the
                    ' working directory switched back, its "_COPY.937" result lands in strWorkDir
                    ' and is then copied into WorkDir as the input.
                    strTFSFilename = strTempWorkDir & "\" & strSourceFileName
                    Try
                        My.Computer.FileSystem.DeleteFile(strTFSFilename)
                    Catch ex As Exception
                    End Try
                    My.Computer.FileSystem.CopyFile(T_Filename.Text, strTFSFilename)
                    x9qobj.WorkingDirectory = strWorkDir
                    x9qobj.ListDelete(strTFSFilename, strNotCorrectableFile)
                    strZFSFilename = strWorkDir & "\" & strSourceFileName & "_COPY.937"
                    strSRCE = strTempWorkDir & "\" & strSourceFileName & "_COPY.937"
                    Try
                        My.Computer.FileSystem.DeleteFile(strSRCE)
                    Catch ex As Exception
                    End Try
                    My.Computer.FileSystem.CopyFile(strZFSFilename, strSRCE)
                    Me.Cursor = Cursors.Default
                End If

                ' The non-conforming count is cleared before conversion; it is set back to 1
                ' afterwards once results are copied.
                g_nLastNonConformingCount = 0
                nInitObjectRec61and68Settings()

                If B_ConvertImages.Checked = True Then
                    nImageConvert = 1
                Else
                    nImageConvert = 0
                End If
                If B_RepairImages.Checked = True Then
                    x9qobj.RepairImages = True
                Else
                    x9qobj.RepairImages = False
                End If
                ' A non-numeric threshold or size falls back to the defaults. Only FormatException
                ' is caught, so an out-of-range number such as one above Int32.MaxValue escapes to
                ' the outer handler.
                Try
                    x9qobj.RepairThreshold = Convert.ToInt32(T_RepairThresh.Text)
                Catch ex As FormatException
                    ' Set to default.
                    x9qobj.RepairThreshold = 6
                End Try
                Try
                    x9qobj.MaxImageSize = Convert.ToInt32(T_MaxImageSize.Text)
                Catch ex As FormatException
                    ' Set to default.
                    x9qobj.MaxImageSize = 140000
                End Try
                nRepairImages = If(x9qobj.RepairImages = False, 0, 1)
                nRecalcIQAMetric = 1
                ' For conversion the working directory is passed as empty when no setting exists,
                ' unlike the "Images" default used above.
                If VBG.g_ax9workingDir.Length = 0 Then
                    strWorkDir = ""
                Else
                    strWorkDir = VBG.g_ax9workingDir
                End If
                x9qobj.WorkingDirectory = strWorkDir
                x9qobj.DestinationFile = ""
                Try
                    x9qobj.DestinationFile = T_CorrectorDest.Text
                Catch
                    x9qobj.DestinationFile = ""
                End Try
                ' Both Build* helpers run before their VBG names are handed to x9qobj, so the
                ' suspects and report paths are current for this source.
                BuildSuspectsFilename()
                BuildReportFilename()
                x9qobj.PickFile = VBG.g_PickFile
                x9qobj.ReportFile = VBG.g_ReportFile
                x9qobj.AnalysisFile = VBG.g_AnalysisFile
                ' The library's own progress window is turned off and its callback is pointed at
                ' this dialog, which is shown modeless and refreshed first so it paints before the
                ' blocking conversion call.
                Dim dlg As New ProgressDialog(x9qobj)
                dlg.progressFunc(0, 0, "")
                dlg.Show(Me)
                dlg.Refresh()
                x9qobj.ShowProgressDialog = False
                x9qobj.ProgressCallback = AddressOf dlg.progressFunc
                Cursor = Cursors.WaitCursor

                'added 11/19/13 to add support through X9Lib 5.4.1
                nRetVal = x9qobj.ConvertFrom937Ex(strSRCE, CType(epEncodingType, X9CharType), CType(X937_BYTEORDER, X9ByteOrder), CType(CInt(TIFF_BYTEORDER), X9ByteOrder), nImageConvert, nRecalcIQAMetric, strScreenListing, strErrList, errCount)

                ' Conversion is synchronous: the dialog is closed and the buttons re-enabled
                ' before the result is examined.
                Cursor = Cursors.Default
                dlg.Close()
                dlg.Dispose()
                CorrectorGoAll.Enabled = True
                QualifierGo.Enabled = True
                CorrectorGoBadChar.Enabled = True
                If (nRetVal = 0) Then
                    strZFSFilename = "Conversion was successful."
                    T_QualifierStatus.Text = strZFSFilename
                    T_QualifierStatus.BackColor = Color.LightGreen
                    MessageBox.Show("Completed successfully.", "X9.37 Correct All")
                    ' errCount counts the entries returned in strErrList; the list is shown only
                    ' when it is non-zero.
                    If (errCount > 0) Then
                        MessageBox.Show(strErrList, "X9.37 Correct All Report")
                    End If
                ElseIf (nRetVal = X9Result.X91_conversion_error_unable_to_balance_but_complete Or nRetVal = X9Result.X91_conversion_success_with_nonprintable_bad_data_in_field_removed Or nRetVal = X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding Or nRetVal = X9Result.X91_conversion_error_unable_to_balance_and_incomplete) Then
                    strZFSFilename = "Conversion was successful with some issues."
                    If nRetVal = X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding Then
                        strZFSFilename = "Conversion was successful but destination file may not conform."
                    ElseIf nRetVal = X9Result.X91_conversion_error_unable_to_balance_but_complete Then
                        strZFSFilename = "Conversion was successful but destination file may not balance."
                    ElseIf nRetVal = X9Result.X91_conversion_error_unable_to_balance_and_incomplete Then
                        strZFSFilename = "Conversion was successful but destination file may not balance."
                    ElseIf nRetVal = X9Result.X91_conversion_success_with_nonprintable_bad_data_in_field_removed Then
                        strZFSFilename = "Conversion was successful but destination file may not print."
                    End If
                    T_QualifierStatus.Text = strZFSFilename
                    T_QualifierStatus.BackColor = Color.LightYellow
                    ' GetMessage replaces strZFSFilename with the library text after the status
                    ' box has already been set, so the status keeps the shorter wording chosen
                    ' above.
                    x9qobj.GetMessage(nRetVal, strZFSFilename)
                    If nRetVal = X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding Then
                        strZFSFilename = "May not conform to Annex F and/or X9.100-181."
                    End If
                    MessageBox.Show("Completed successfully.", "X9.37 Correct All")
                    If (errCount > 0) Then
                        MessageBox.Show(strErrList, "X9.37 Correct All Report")
                    End If
                Else
                    ' Any other non-zero code counts as a failure. The library text goes to both
                    ' the status box and a warning box, followed by the error list if one was
                    ' returned.
                    x9qobj.GetMessage(nRetVal, strZFSFilename)
                    T_QualifierStatus.Text = strZFSFilename
                    T_QualifierStatus.BackColor = Color.White
                    T_QualifierStatus.ForeColor = Color.Black
                    MessageBox.Show("The Correct All operation experienced the following AX9Lib problem: " & strZFSFilename, "X9.37 Correct All Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    If strErrList.Length > 0 Then MessageBox.Show(strErrList, "X9.37 Correct All Failed")
                End If

                ' Every completed run clears the qualifier and TIFF results, so Test File must be
                ' run again before another correction. On the licensed path CopyResultsFiles also
                ' publishes the output.
                If g_nActiveLicenseFlag > 0 Then
                    g_nActiveCorrectorResult = 2
                    g_nLastNonConformingCount = 1
                    g_nActiveQualifierResult = 0
                    g_nActiveCorrectTIFFResult = 0
                    CopyResultsFiles()
                Else
                    g_nActiveCorrectorResult = 0
                    g_nActiveQualifierResult = 0
                    g_nActiveCorrectTIFFResult = 0
                End If

                If errCount > 0 Then
                    ' The summary goes to the results directory when one is set; otherwise it goes
                    ' to the working or "Images" folder, named "<source name>.sum".
                    If VBG.g_ax9resultsDir.Length = 0 Then
                        If VBG.g_ax9workingDir.Length = 0 Then
                            strWorkDir = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                        Else
                            strWorkDir = VBG.g_ax9workingDir
                        End If
                        VBG.g_ax9resultsDir = Path.GetDirectoryName(T_Filename.Text) & "\Results"
                    Else
                        strWorkDir = VBG.g_ax9resultsDir
                    End If
                    strNotCorrectableObjectFile = strWorkDir & "\" & Path.GetFileName(T_Filename.Text) & ".sum"
                    Try
                        ' The old summary is deleted first because Binary mode opens an existing
                        ' file without truncating it, so bytes from a longer earlier summary would
                        ' remain.
                        System.IO.File.Delete(strNotCorrectableObjectFile)
                        FileOpen(1, strNotCorrectableObjectFile, OpenMode.Binary)
                        FilePut(1, strErrList)
                        FileClose(1)
                    Catch
                        MessageBox.Show("There was a problem creating the summary file.", "X9.37 Correct All")
                    End Try
                End If

                ' Cleanup only happens on the removal path, deleting the trimmed input and the
                ' whole temporary WorkDir tree. The "_del" file beside the destination is kept.
                If nFilesPresent > 0 Then
                    My.Computer.FileSystem.DeleteFile(strSRCE)
                    My.Computer.FileSystem.DeleteDirectory(strTempWorkDir, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
            Else
                ' Only the first missing name is reported; the result flags are cleared either
                ' way.
                If T_Filename.Text.Length = 0 Then
                    MessageBox.Show("The source filename has not been selected", "X9.37 Correct All")
                ElseIf T_CorrectorDest.Text.Length = 0 Then
                    MessageBox.Show("The destination filename has not been selected", "X9.37 Correct All")
                End If
                g_nActiveCorrectorResult = 0
                g_nActiveQualifierResult = 0
                g_nActiveCorrectTIFFResult = 0
                T_QualifierStatus.Text = ""
                T_QualifierStatus.BackColor = Color.White
                T_QualifierStatus.ForeColor = Color.Black
            End If

            g_nActiveOperation = ACT_NONE
        Catch ex As Exception
            ' Any unexpected exception restores the cursor, buttons and activity flag so the form
            ' stays usable. The temporary WorkDir is left in place in that case.
            Cursor = Cursors.Default
            g_nActiveOperation = ACT_NONE
            CorrectorGoAll.Enabled = True
            QualifierGo.Enabled = True
            CorrectorGoBadChar.Enabled = True
            MessageBox.Show("Error. " & ex.Message, "X9.37 Correct All")
        End Try
    End Sub
    ''' <summary>
    ''' Opens the current source in an external viewer. The command is logged through x9qobj before
    ''' Shell runs it without waiting, and a launch failure only shows a message.
    ''' </summary>
    Private Sub MenuViewSource_Click(sender As Object, e As EventArgs) Handles MenuViewSource.Click
        Try
            Dim strMsg As String
            Dim strViewerOptions As String
            Dim strSourceName As String
            Dim strFCExt As String

            ' The source path follows the selected tab: the UCD and TIFF tabs use their own source
            ' boxes, and every other tab uses T_Filename.
            If MainX9QTab.SelectedTab.Name = "UCDTab" Then
                strSourceName = T_SourceConvertToUCD.Text
            ElseIf MainX9QTab.SelectedTab.Name = "TIFFTab" Then
                strSourceName = T_TIFFCorrectorSource.Text
            Else
                strSourceName = T_Filename.Text
            End If
            ' A completed TIFF correction takes priority over the tab choice and hands the whole
            ' job to CorrectTIFFViewSource.
            If g_nActiveCorrectTIFFResult > 0 Then
                CorrectTIFFViewSource()
                Exit Sub
            End If
            If strSourceName.Length > 0 Then
                strFCExt = Path.GetExtension(strSourceName)
                ' The compare ignores case, so ".TIF" also uses the TIFF viewer branch.
                If strFCExt.ToLowerInvariant() = ".tif" Then
                    ' The system image viewer is tried first. If Shell throws, the catch retries
                    ' with the Paint program, quoting both the executable and the path.
                    strViewerOptions = "rundll32.exe C:\WINDOWS\System32\shimgvw.dll,ImageView_Fullscreen " & strSourceName
                    strMsg = "Now calling the TIFF Viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strMsg)
                    x9qobj.LogMessage(strViewerOptions)
                    Try
                        Shell(strViewerOptions, AppWinStyle.NormalFocus, False)
                        Exit Sub
                    Catch exc As Exception
                        strViewerOptions = Chr(34) & "MSPAINT.EXE" & Chr(34) + " " & Chr(34) & strSourceName & Chr(34)
                        strMsg = "Now calling MSPaint using the following options" & vbCrLf
                        x9qobj.LogMessage(strMsg)
                        x9qobj.LogMessage(strViewerOptions)
                        Try
                            Shell(strViewerOptions, AppWinStyle.NormalFocus, False)
                        Catch exb As Exception
                            MessageBox.Show("There was a problem viewing the source TIFF file.", "View TIFF Source")
                        End Try
                    End Try
                ElseIf strFCExt = ".nsf" Or strFCExt = ".NSF" Then
                    strViewerOptions = Chr(34) & VBG.g_strTextViewer & Chr(34) + " " & Chr(34) & strSourceName & Chr(34)
                    strMsg = "Now calling the NSF Viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strMsg)
                    x9qobj.LogMessage(strViewerOptions)
                    Try
                        Shell(strViewerOptions, AppWinStyle.NormalFocus, False)
                    Catch exc As Exception
                        MessageBox.Show("There was a problem accessing the source NSF file with the text viewer application.", "View NSF Source")
                    End Try
                ElseIf strFCExt = ".CSV" Or strFCExt = ".csv" Then
                    strViewerOptions = Chr(34) & VBG.g_strTextViewer & Chr(34) + " " & Chr(34) & strSourceName & Chr(34)
                    strMsg = "Now calling the CSV Viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strMsg)
                    x9qobj.LogMessage(strViewerOptions)
                    Try
                        Shell(strViewerOptions, AppWinStyle.NormalFocus, False)
                    Catch exc As Exception
                        MessageBox.Show("There was a problem accessing the source CSV file with the text viewer application.", "View CSV Source")
                    End Try
                    ' Test the file's extension.
                ElseIf strFCExt = ".936" Then
                    ' X9.36 files use the x9viewer application.
                    strViewerOptions = Chr(34) & VBG.g_strX9Viewer & Chr(34) + " -v wfb " + Chr(34) & strSourceName & Chr(34)
                    ' The ".936" test is exact, and this branch passes "-v wfb", while the final
                    ' branch passes "-V 937" for every remaining extension.
                    strMsg = "Now calling the X9 Viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strMsg)
                    x9qobj.LogMessage(strViewerOptions)
                    Try
                        Shell(strViewerOptions, AppWinStyle.NormalFocus, False)
                    Catch exc As Exception
                        MessageBox.Show("The X9 Viewer application was not available.", "View X9.36 Source")
                    End Try
                Else
                    ' All other  file types use the X9Viewer application.
                    strViewerOptions = Chr(34) & VBG.g_strX9Viewer & Chr(34) + " -V 937 " + Chr(34) & strSourceName & Chr(34)
                    strMsg = "Now calling the X9 Viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strMsg)
                    x9qobj.LogMessage(strViewerOptions)
                    Try
                        Shell(strViewerOptions, AppWinStyle.NormalFocus, False)
                    Catch exc As Exception
                        MessageBox.Show("The X9 Viewer application was not available.", "View X9.37 Source")
                    End Try
                End If
            Else
                MessageBox.Show("A source file has not been selected.", "View X9.37 Source")
            End If

        Catch ex As Exception
            ' Catches failures outside the per-viewer handlers, such as a null SelectedTab, and
            ' shows only the exception text.
            MessageBox.Show("Error. " & ex.Message)
        End Try
    End Sub

End Class
