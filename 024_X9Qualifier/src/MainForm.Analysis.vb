' Analyzes the selected source or destination check image file against a chosen format and reports
' how many errors or nonconforming items were found. Each analyze handler checks the file's
' header, maps the format combo box to a format token and builds one argument string. That string
' goes to either an in-process x9cmd object or an external x9Cmd.exe, and completion is detected
' by a ".sem" file appearing next to the analysis log. The error count is then read from the log's
' first line. g_nActiveOperation is ACT_ANALYSIS while the analyzer runs, and
' g_nActiveAnalysisResult records which file was analyzed last; the right-click handlers open help
' topics.
Imports System.IO
Imports MelsaRia.X9Lib
Imports Ax9Lib

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the error count stored as the last comma-separated field of the first line of an
    ''' analysis log, or -1 on any failure. For example, the first line "A","B","12" splits into
    ''' three tokens, the last becomes 12 once its quotes are removed, and 12 is returned. An empty
    ''' file makes ReadLine return Nothing, so Split throws and the result is -1, which the callers
    ''' report as "no error count available".
    ''' </summary>
    Private Function nGetAnalysisFileErrorCount(ByVal strFile As String) As Integer
        Dim nErrorCount As Integer = -1
        Dim tsr As StreamReader = Nothing
        Dim Delimiters As Char() = {","c}
        Dim Tokens As String()

        Try
            tsr = New StreamReader(strFile)
            ' The limit of 20 means a line with more than 20 fields leaves its remaining commas
            ' inside the final token, so parsing that token fails and the function returns -1.
            Tokens = tsr.ReadLine.Split(Delimiters, 20)
            Dim r As Integer = Tokens.Length

            ' Chr(34) is the double quote, stripped so a quoted numeric field like "3" can be
            ' parsed.
            nErrorCount = Integer.Parse(Tokens(Tokens.Length - 1).Replace(Chr(34), ""))
        Catch
            ' The reader may be Nothing if the constructor itself failed, so it is closed only
            ' when it was opened.
            If Not tsr Is Nothing Then
                tsr.Close()
            End If

            Return -1
        End Try

        ' The close is wrapped separately so a failure while closing cannot discard a count that
        ' was already parsed.
        Try
            tsr.Close()
        Catch
        End Try

        Return nErrorCount
    End Function

    ''' <summary>
    ''' Validates the source file, then either opens it in the viewer or runs a non-interactive
    ''' analysis into sourceanalysis.log and shows a pass or fail summary. Every early exit shows
    ''' its own message, except where CheckForActivity or CheckWorkingDirectory stop the handler.
    ''' </summary>
    Private Sub B_AnalyzeSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_AnalyzeSource.Click
        Dim nReturnValue As Integer = 0
        Dim nModeValue As Integer = 0
        Dim strViewerCommand As String
        Dim strViewerGUI As String
        Dim strViewerExe As String
        Dim strViewerPath As String = ""
        Dim strSemFile As String
        Dim nAnalysisStatus As Integer = 0
        Dim nAnalysisCode As Integer = 0
        Dim nErrorCount As Integer = 0
        Dim strVariant As String = ""
        Dim strVersion As String = ""
        Dim strDate As String = ""
        Dim strOriginator As String = ""
        Dim strDestination As String = ""
        Dim strICL As String = ""
        Dim Commandfilename As String = ""

        ' The file name given here is replaced by the full path next to the viewer before the
        ' process is started.
        Dim psi As New ProcessStartInfo("x9Cmd.exe")

        Try
            ' A positive result from CheckForActivity ends the handler before anything else is
            ' touched.
            If CheckForActivity("Analyze Source") > 0 Then Exit Sub
            g_nActiveOperation = ACT_NONE

            If (T_SourceConvertToUCD.Text.Length = 0) Then
                MessageBox.Show("A source file has not been selected.", "Analyze Source")
                Exit Sub
            End If
            ' The inner Try turns any exception from the existence or header check into a single
            ' "problem accessing" message instead of the generic outer one.
            Try
                If Not (System.IO.File.Exists(T_SourceConvertToUCD.Text)) Then
                    MessageBox.Show("The source file does not exist.", "Analyze Source")
                    Exit Sub
                End If
                ' A nonzero result rejects the file. The header values returned through the ByRef
                ' arguments are not used afterwards, and strICL is overwritten by the combo box
                ' mapping below.
                nReturnValue = x9qobj.GetHeaderInFile(T_SourceConvertToUCD.Text, strVariant, strVersion, strDate, strOriginator, strDestination, strICL, Commandfilename)
                If (nReturnValue <> 0) Then
                    MessageBox.Show("Error - the source file is not compatible with standard X9.37 formatting.", "Analyze Source")
                    Exit Sub
                End If
            Catch
                MessageBox.Show("There was a problem accessing the source file.", "Analyze Source")
                Exit Sub
            End Try

            ' A nonzero result from CheckWorkingDirectory ends the handler; the analysis log and
            ' semaphore file live in the working directory.
            nReturnValue = CheckWorkingDirectory(0)
            If (nReturnValue <> 0) Then Exit Sub

            ' SelectedIndex is zero-based, so the first entry maps to 1. With no selection the
            ' index is -1, giving 0, which falls through to the Else branch and "ucd". For
            ' example, index 5 gives 6 and the token "937".
            nModeValue = C_AnalyzerICLFormat.SelectedIndex + 1

            If nModeValue = 1 Then
                strICL = "ucd"
            ElseIf nModeValue = 2 Then
                strICL = "frb"
            ElseIf nModeValue = 3 Then
                strICL = "vpt"
            ElseIf nModeValue = 4 Then
                strICL = "ept"
            ElseIf nModeValue = 5 Then
                strICL = "svpco"
            ElseIf nModeValue = 2 Then
                strICL = "frb"
            ElseIf nModeValue = 6 Then
                strICL = "937"
            ElseIf nModeValue = 7 Then
                strICL = "937w61"
            ElseIf nModeValue = 8 Then
                strICL = "937w"
            ElseIf nModeValue = 9 Then
                strICL = "180"
            ElseIf nModeValue = Canadian_X9_100_180_2006 Then
                strICL = "cdn"
            ElseIf nModeValue = Wells_Fargo_936 Then
                strICL = "wfb"
            Else
                strICL = "ucd"
            End If

            ' With CB_OpenAnalysis checked, the viewer is launched interactively with the format
            ' token and the file, each quoted so that paths with spaces stay single arguments. No
            ' log is produced and the handler returns, so no error count is shown.
            If (CB_OpenAnalysis.Checked = True) Then
                strViewerCommand = Chr(34) + VBG.g_strX9Viewer + Chr(34) + " -v " + Chr(34) + strICL + Chr(34) + " " + Chr(34) + T_SourceConvertToUCD.Text + Chr(34)

                strViewerGUI = "Now calling the X9 file viewer using the following options" + Chr(13) + Chr(10)
                x9qobj.LogMessage(strViewerGUI)
                x9qobj.LogMessage(strViewerCommand)

                Try
                    ' Shell returns as soon as the viewer is launched; this handler does not wait
                    ' for it.
                    Shell(strViewerCommand, AppWinStyle.NormalFocus)
                Catch ex As Exception
                    MessageBox.Show("The X9 Viewer/Format Analyzer application was not available.", "Analyze Source", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
                Exit Sub
            End If

            ' The external analyzer runs with the viewer's folder as its working directory and is
            ' expected to sit beside the viewer executable.
            strViewerPath = Path.GetDirectoryName(VBG.g_strX9Viewer)

            strViewerGUI = Path.GetDirectoryName(VBG.g_strX9Viewer)
            strViewerExe = My.Computer.FileSystem.CombinePath(strViewerGUI, "x9Cmd.exe")

            ' Any log left from an earlier run is deleted first so that an old result cannot be
            ' read as this run's count. If the deletion fails, the handler stops rather than risk
            ' reporting stale data.
            Dim strAnalysisFile As String = My.Computer.FileSystem.CombinePath(VBG.g_ax9workingDir, "sourceanalysis.log")
            If (System.IO.File.Exists(strAnalysisFile)) Then
                Try
                    System.IO.File.Delete(strAnalysisFile)
                Catch ioerror As System.IO.IOException
                    MessageBox.Show("There was a problem deleting the previous analysis file in the working directory.", "Analyze Source", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                Catch
                    MessageBox.Show("There was a problem deleting the analysis file in the working directory.", "Analyze Source", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End If

            ' The semaphore file marks a finished analysis. A leftover one would end the polling
            ' loop at once, so it is removed before starting.
            strSemFile = strAnalysisFile + ".sem"
            If (System.IO.File.Exists(strSemFile)) Then
                Try
                    System.IO.File.Delete(strSemFile)
                Catch
                    MessageBox.Show("There was a problem deleting the semaphore file in the working directory.", "Analyze Source", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End If

            ' The string holds five arguments: -a, the log path, -v, the format token and the file
            ' path. The same string is used for the in-process and external runs, and it begins
            ' with a space because it is appended after the executable name.
            strViewerCommand = " -a " + Chr(34) + strAnalysisFile + Chr(34) + " -v " + Chr(34) + strICL + Chr(34) + " " + Chr(34) + T_SourceConvertToUCD.Text + Chr(34)

            nAnalysisStatus = 0        'no action taken yet
            ' This marks an analysis as running for the duration of the run; it is set back to
            ' ACT_NONE once the run is over.
            g_nActiveOperation = ACT_ANALYSIS

            ' In-process attempt. It counts as finished only if AnalyzeICLFile returns 0 and the
            ' semaphore file exists. Otherwise the status stays at 2, and the external run below
            ' is attempted.
            If (g_nUCDAnalysis_UseCommandLine = 0) Then
                strViewerGUI = "Accessing X9 Viewer Assembly directly using the following command string: "
                x9qobj.LogMessage(strViewerGUI)
                x9qobj.LogMessage(strViewerCommand)

                ' The 5 matches the five arguments in strViewerCommand.
                AnalyzeICLFile(strViewerCommand, 5, nReturnValue)
                nAnalysisStatus = 2        'Not really finished yet, so show the proper message if canceled
                If (nReturnValue = 0) Then
                    If (System.IO.File.Exists(strSemFile)) Then
                        nAnalysisStatus = 1
                    End If
                End If
            End If

            ' The external run happens when command-line mode is configured or when the in-process
            ' attempt did not set status 1. The status is reset to 0 before polling, so the
            ' earlier 2 does not carry over.
            If (g_nUCDAnalysis_UseCommandLine > 0) Or (Not nAnalysisStatus = 1) Then
                strViewerGUI = "Accessing X9 Viewer using the following command line options: "
                x9qobj.LogMessage(strViewerGUI)
                x9qobj.LogMessage(strViewerCommand)

                psi.Arguments = strViewerCommand
                psi.WorkingDirectory = strViewerPath
                psi.FileName = strViewerExe
                ' With UseShellExecute on, the arguments are passed through the shell launch and
                ' the working directory set above applies to the started process.
                psi.UseShellExecute = True

                ' The progress status is set before the dialog is attached.
                x9qobj.ProgressStatus = X9ProgressStatus.progressstat_notimplemented

                ' The dialog is primed with an empty call to progressFunc before it is shown
                ' modeless and owned by this form. The x9qobj callback is then pointed at it.
                Dim progress_form As New ProgressDialog(x9qobj)
                progress_form.progressFunc(0, 0, "")
                progress_form.Show(Me)
                progress_form.Refresh()
                x9qobj.ShowProgressDialog = False
                x9qobj.ProgressCallback = AddressOf progress_form.progressFunc

                nAnalysisStatus = 0
                nAnalysisCode = 0
                ' The first pass starts the process; a failure to start sets status 4 and ends the
                ' loop. Each later pass calls WaitUpTo30Seconds(1) and then checks for the
                ' semaphore. Completion is detected only through that file, never by waiting on
                ' the process. nAnalysisCode is 1 after the start, so the timeout at 150 comes
                ' after 149 wait calls.
                While (nAnalysisStatus = 0)

                    If (nAnalysisCode = 0) Then
                        Try
                            System.Diagnostics.Process.Start(psi)
                        Catch ex As Exception
                            nAnalysisStatus = 4        'the analyzer could not be run
                        End Try
                        nAnalysisCode = nAnalysisCode + 1
                    Else
                        Call WaitUpTo30Seconds(1)
                        nAnalysisCode = nAnalysisCode + 1
                        If (nAnalysisCode > 90) Then
                            nReturnValue = 0
                        Else
                            nReturnValue = 0
                        End If
                        If (nReturnValue > 0) Then
                            nAnalysisStatus = 2        'The user clicked the cancel button
                        End If
                        ' The semaphore test runs before the timeout test. If the file appears on
                        ' exactly the 150th pass, status 3 overrides 1 and a timeout is reported.
                        If (System.IO.File.Exists(strSemFile)) Then
                            nAnalysisStatus = 1
                        End If
                        If (nAnalysisCode = 150) Then
                            nAnalysisStatus = 3        'The analysis timed out
                        End If
                    End If
                End While

                ' The dialog is closed and disposed once polling has ended, whatever the outcome.
                progress_form.Close()
                progress_form.Dispose()
            End If

            g_nActiveOperation = ACT_NONE

            ' The failure statuses are checked before the log is read, so a log is read only after
            ' status 1, or when the in-process run succeeded in command-line-off mode.
            If (nAnalysisStatus = 4) Then          'the analyzer could not be run
                MessageBox.Show("The X9 Viewer/Format Analyzer application was not available.", "Analyze Source", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            If (nAnalysisStatus = 2) Then      'The user clicked the cancel buton
                MessageBox.Show("The analyze operation was terminated. No result is available for viewing.", "Analyze Source", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            If (nAnalysisStatus = 3) Then      'The analysis timed out
                MessageBox.Show("The analyze operation timed-out before a result was obtained.", "Analyze Source", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            If (nAnalysisStatus = 5) Then      'There was a known analysis formatting error
                MessageBox.Show("There was a problem during the analyze operation.", "Analyze Source", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            ' g_nActiveAnalysisResult is updated whenever a log exists, even if its count cannot
            ' be parsed. When the log is absent, this handler shows nothing further.
            If (System.IO.File.Exists(strAnalysisFile)) Then
                nErrorCount = nGetAnalysisFileErrorCount(strAnalysisFile)
                g_nActiveAnalysisResult = ACTIVE_ANALYSIS_SOURCE

                ' A count of 0 passes, -1 means the first line could not be parsed, and 1 uses the
                ' singular wording. Any other value is inserted into the plural message; for
                ' example, 7 gives "Fail - 7 errors or nonconforming items were found in the ICL
                ' file."
                If (nErrorCount = 0) Then
                    MsgBox("Pass - no errors or non-conforming items were found in the ICL file.", MsgBoxStyle.OkOnly, "Analyze Source")
                Else
                    If (nErrorCount = -1) Then
                        MsgBox("The resulting analysis log file had formatting errors. No error count is available.", MsgBoxStyle.OkOnly, "Analyze Source")
                    Else
                        If (nErrorCount = 1) Then
                            MsgBox("Fail - 1 error or nonconforming item was found in the ICL file.", MsgBoxStyle.OkOnly, "Analyze Source")
                        Else
                            strViewerGUI = "Fail - " + nErrorCount.ToString() + " errors or nonconforming items were found in the ICL file."
                            MsgBox(strViewerGUI, MsgBoxStyle.OkOnly, "Analyze Source")
                        End If
                    End If
                End If
            End If
            g_nActiveOperation = ACT_NONE
        Catch ex As Exception
            MessageBox.Show("Error. " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors the source handler, but uses the destination text box, writes destanalysis.log,
    ''' records ACTIVE_ANALYSIS_DEST, and warns when no log file was produced.
    ''' </summary>
    Private Sub B_AnalyzeDestination_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_AnalyzeDestination.Click
        Dim nReturnValue As Integer = 0
        Dim nModeValue As Integer = 0
        Dim strViewerCommand As String
        Dim strViewerGUI As String
        Dim strViewerExe As String
        Dim strViewerPath As String
        Dim strSemFile As String
        Dim nAnalysisStatus As Integer = 0
        Dim nAnalysisCode As Integer = 0
        Dim nErrorCount As Integer = 0
        Dim strVariant As String = ""
        Dim strVersion As String = ""
        Dim strDate As String = ""
        Dim strOriginator As String = ""
        Dim strDestination As String = ""
        Dim strICL As String = ""
        Dim Commandfilename As String = ""


        Dim psi As New ProcessStartInfo("x9Cmd.exe")

        Try
            ' A positive result from CheckForActivity ends the handler, just as in the source
            ' handler.
            If CheckForActivity("Analyze Destination") > 0 Then Exit Sub
            g_nActiveOperation = ACT_NONE

            If (T_DestinationConvertToUCD.Text.Length = 0) Then
                MessageBox.Show("A destination file has not been selected.", "Analyze Destination")
                Exit Sub
            End If
            Try
                If Not (System.IO.File.Exists(T_DestinationConvertToUCD.Text)) Then
                    MessageBox.Show("The destination file does not exist.", "Analyze Destination")
                    Exit Sub
                End If
                ' Only the return code matters here; strICL is replaced by the combo box mapping
                ' below.
                nReturnValue = x9qobj.GetHeaderInFile(T_DestinationConvertToUCD.Text, strVariant, strVersion, strDate, strOriginator, strDestination, strICL, Commandfilename)
                If (nReturnValue <> 0) Then
                    MessageBox.Show("Error - the destination file is not compatible with standard X9.37 formatting.", "Analyze Destination")
                    Exit Sub
                End If
            Catch
                MessageBox.Show("There was a problem accessing the destination file.", "Analyze Destination")
                Exit Sub
            End Try

            nReturnValue = CheckWorkingDirectory(0)
            If (nReturnValue <> 0) Then Exit Sub

            ' The same zero-based index plus one mapping as the source handler, with "ucd" for no
            ' selection or any unmatched value.
            nModeValue = C_AnalyzerICLFormat.SelectedIndex + 1

            If nModeValue = 1 Then
                strICL = "ucd"
            ElseIf nModeValue = 2 Then
                strICL = "frb"
            ElseIf nModeValue = 3 Then
                strICL = "vpt"
            ElseIf nModeValue = 4 Then
                strICL = "ept"
            ElseIf nModeValue = 5 Then
                strICL = "svpco"
            ElseIf nModeValue = 2 Then
                strICL = "frb"
            ElseIf nModeValue = 6 Then
                strICL = "937"
            ElseIf nModeValue = 7 Then
                strICL = "937w61"
            ElseIf nModeValue = 8 Then
                strICL = "937w"
            ElseIf nModeValue = 9 Then
                strICL = "180"
            ElseIf nModeValue = Canadian_X9_100_180_2006 Then
                strICL = "cdn"
            ElseIf nModeValue = Wells_Fargo_936 Then
                strICL = "wfb"
            Else
                strICL = "ucd"
            End If

            ' Interactive viewing of the destination file skips analysis, so no log is produced
            ' and no count is shown.
            If (CB_OpenAnalysis.Checked = True) Then
                strViewerCommand = Chr(34) + VBG.g_strX9Viewer + Chr(34) + " -v " + Chr(34) + strICL + Chr(34) + " " + Chr(34) + T_DestinationConvertToUCD.Text + Chr(34)

                strViewerGUI = "Now calling the X9 file viewer using the following options" + Chr(13) + Chr(10)
                x9qobj.LogMessage(strViewerGUI)
                x9qobj.LogMessage(strViewerCommand)

                Try
                    Shell(strViewerCommand, AppWinStyle.NormalFocus)
                Catch ex As Exception
                    MessageBox.Show("The X9 Viewer/Format Analyzer application was not available.", "Analyze Destination", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
                Exit Sub
            End If
            strViewerPath = Path.GetDirectoryName(VBG.g_strX9Viewer)

            strViewerGUI = Path.GetDirectoryName(VBG.g_strX9Viewer)
            strViewerExe = My.Computer.FileSystem.CombinePath(strViewerGUI, "x9Cmd.exe")

            ' A separate log name from the source analysis keeps the two results from overwriting
            ' each other in the shared working directory.
            Dim strAnalysisFile As String = My.Computer.FileSystem.CombinePath(VBG.g_ax9workingDir, "destanalysis.log")
            If (System.IO.File.Exists(strAnalysisFile)) Then
                Try
                    System.IO.File.Delete(strAnalysisFile)
                Catch ioerror As System.IO.IOException
                    MessageBox.Show("There was a problem deleting the previous analysis file in the working directory.", "Analyze Destination", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                Catch
                    MessageBox.Show("There was a problem deleting the analysis file in the working directory.", "Analyze Destination", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End If

            ' The stale semaphore is removed so that the polling below waits for this run's
            ' marker.
            strSemFile = strAnalysisFile + ".sem"
            If (System.IO.File.Exists(strSemFile)) Then
                Try
                    System.IO.File.Delete(strSemFile)
                Catch
                    MessageBox.Show("There was a problem deleting the semaphore file in the working directory.", "Analyze Destination", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End If

            strViewerCommand = " -a " + Chr(34) + strAnalysisFile + Chr(34) + " -v " + Chr(34) + strICL + Chr(34) + " " + Chr(34) + T_DestinationConvertToUCD.Text + Chr(34)

            nAnalysisStatus = 0        'no action taken yet
            g_nActiveOperation = ACT_ANALYSIS

            If (g_nUCDAnalysis_UseCommandLine = 0) Then
                strViewerGUI = "Accessing X9 Viewer Assembly directly using the following command string: "
                x9qobj.LogMessage(strViewerGUI)
                x9qobj.LogMessage(strViewerCommand)

                ' Five is the argument count in strViewerCommand. A nonzero return or a missing
                ' semaphore sends control to the external run.
                AnalyzeICLFile(strViewerCommand, 5, nReturnValue)
                nAnalysisStatus = 2        'Not really finished yet, so show the proper message if canceled
                If (nReturnValue = 0) Then
                    If (System.IO.File.Exists(strSemFile)) Then
                        nAnalysisStatus = 1
                    End If
                End If
            End If

            ' The external run takes over in command-line mode or when the in-process run did not
            ' reach status 1.
            If (g_nUCDAnalysis_UseCommandLine > 0) Or (Not nAnalysisStatus = 1) Then
                strViewerGUI = "Accessing X9 Viewer using the following command line options: "
                x9qobj.LogMessage(strViewerGUI)
                x9qobj.LogMessage(strViewerCommand)

                psi.Arguments = strViewerCommand
                psi.WorkingDirectory = strViewerPath
                psi.FileName = strViewerExe
                psi.UseShellExecute = True

                x9qobj.ProgressStatus = X9ProgressStatus.progressstat_notimplemented

                Dim progress_form As New ProgressDialog(x9qobj)
                progress_form.progressFunc(0, 0, "")
                progress_form.Show(Me)
                progress_form.Refresh()
                x9qobj.ShowProgressDialog = False
                x9qobj.ProgressCallback = AddressOf progress_form.progressFunc

                nAnalysisStatus = 0
                nAnalysisCode = 0
                ' This uses the same polling scheme as the source handler: start once, then wait
                ' and check for the semaphore, with a timeout on the 150th pass.
                While (nAnalysisStatus = 0)

                    If (nAnalysisCode = 0) Then
                        Try
                            System.Diagnostics.Process.Start(psi)
                        Catch ex As Exception
                            nAnalysisStatus = 4        'the analyzer could not be run
                        End Try
                        nAnalysisCode = nAnalysisCode + 1
                    Else
                        Call WaitUpTo30Seconds(1)
                        nAnalysisCode = nAnalysisCode + 1
                        If (nAnalysisCode > 90) Then
                            nReturnValue = 0
                        Else
                            nReturnValue = 0
                        End If
                        If (nReturnValue > 0) Then
                            nAnalysisStatus = 2        'The user clicked the cancel button
                        End If
                        If (System.IO.File.Exists(strSemFile)) Then
                            nAnalysisStatus = 1
                        End If
                        If (nAnalysisCode = 150) Then
                            nAnalysisStatus = 3        'The analysis timed out
                        End If
                    End If
                End While

                progress_form.Close()
                progress_form.Dispose()
            End If

            g_nActiveOperation = ACT_NONE

            If (nAnalysisStatus = 4) Then          'the analyzer could not be run
                MessageBox.Show("The X9 Viewer/Format Analyzer application was not available.", "Analyze Destination", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            If (nAnalysisStatus = 2) Then      'The user clicked the cancel buton
                MessageBox.Show("The analyze operation was terminated. No result is available for viewing.", "Analyze Destination", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            If (nAnalysisStatus = 3) Then      'The analysis timed out
                MessageBox.Show("The analyze operation timed-out before a result was obtained.", "Analyze Destination", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            If (nAnalysisStatus = 5) Then      'There was a known analysis formatting error
                MessageBox.Show("There was a problem during the analyze operation.", "Analyze Destination", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' The result is recorded as the destination analysis before the count is reported.
            If (System.IO.File.Exists(strAnalysisFile)) Then
                nErrorCount = nGetAnalysisFileErrorCount(strAnalysisFile)
                g_nActiveAnalysisResult = ACTIVE_ANALYSIS_DEST
                If (nErrorCount = 0) Then
                    MsgBox("Pass - no errors or non-conforming items were found in the ICL file.", MsgBoxStyle.OkOnly, "Analyze Destination")
                Else
                    If (nErrorCount = -1) Then
                        MsgBox("The resulting analysis log file had formatting errors. No error count is available.", MsgBoxStyle.OkOnly, "Analyze Destination")
                    Else
                        If (nErrorCount = 1) Then
                            MsgBox("Fail - 1 error or nonconforming item was found in the ICL file.", MsgBoxStyle.OkOnly, "Analyze Destination")
                        Else
                            strViewerGUI = "Fail - " + nErrorCount.ToString() + " errors or nonconforming items were found in the ICL file."
                            MsgBox(strViewerGUI, MsgBoxStyle.OkOnly, "Analyze Destination")
                        End If
                    End If
                End If
            Else
                ' Unlike the source handler, a missing log produces a warning here.
                MessageBox.Show("There was a problem generating the analysis file. No error count is available.", "Analyze Destination", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            g_nActiveOperation = ACT_NONE
        Catch ex As Exception
            MessageBox.Show("Error. " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the analyzer in process by constructing x9cmd with the argument string and count, the
    ''' instance handle of this assembly's first module, this form's window handle and x9qobj. The
    ''' result comes back through the constructor's ByRef argument. If construction throws, the
    ''' failure is logged and 0 is returned, so callers also check for the semaphore file before
    ''' treating the run as finished.
    ''' </summary>
    Private Sub AnalyzeICLFile(ByVal strCommandLine As String, ByVal nArgCount As Integer, ByRef nReturnValue As Integer)
        Dim asm As System.Reflection.Assembly
        Dim modules() As System.Reflection.Module
        Dim i As Integer
        Dim nLibHandle As IntPtr
        Dim cmdobj As x9cmd
        Dim nCommandValue As Integer = 0
        Dim ex As Exception
        Dim message2 As String

        asm = System.Reflection.Assembly.GetExecutingAssembly()
        modules = asm.GetModules()
        i = 0
        ' modules(0) is the assembly's main module, and GetHINSTANCE gives its native instance
        ' handle for the x9cmd constructor.
        nLibHandle = System.Runtime.InteropServices.Marshal.GetHINSTANCE(modules(i))

        Try
            ' The analysis happens inside the constructor; the object is not used after it
            ' returns.
            cmdobj = New x9cmd(strCommandLine, nArgCount, nLibHandle, Me.Handle, x9qobj, nCommandValue)
        Catch ex
            x9qobj.ProgressStatus = X9ProgressStatus.progressstat_notimplemented
            message2 = "Unable to instantiate the X9Cmd: " + ex.Message + " "
            x9qobj.LogMessage(message2)
        End Try

        nReturnValue = nCommandValue
    End Sub

    Private Sub QualifierGo_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles QualifierGo.MouseDown
        Dim helpProv As New HelpProvider()
        Dim x9LibPath As String
        ' Help opens only when help is enabled and the right button is pressed; left clicks are
        ' left to the button's Click handler.
        If (Not g_nActiveHelpEnable = 0) Then
            If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
                x9LibPath = Application.StartupPath.ToString()
                ' The help file is expected in the application's startup folder, and the keyword
                ' index is opened at "Test File".
                helpProv.HelpNamespace = x9LibPath & "\X9Qualifier.chm"
                Help.ShowHelp(Me, helpProv.HelpNamespace, HelpNavigator.KeywordIndex, "Test File")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens help at the "Correct Subset" keyword under the same right-click and help-enabled
    ''' conditions.
    ''' </summary>
    Private Sub CorrectorGo_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim helpProv As New HelpProvider()
        Dim x9LibPath As String
        If (Not g_nActiveHelpEnable = 0) Then
            If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
                x9LibPath = Application.StartupPath.ToString()
                helpProv.HelpNamespace = x9LibPath & "\X9Qualifier.chm"
                Help.ShowHelp(Me, helpProv.HelpNamespace, HelpNavigator.KeywordIndex, "Correct Subset")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens help at the "Correct All" keyword on a right click when help is enabled.
    ''' </summary>
    Private Sub CorrectorGoAll_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CorrectorGoAll.MouseDown
        Dim helpProv As New HelpProvider()
        Dim x9LibPath As String
        If (Not g_nActiveHelpEnable = 0) Then
            If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
                x9LibPath = Application.StartupPath.ToString()
                helpProv.HelpNamespace = x9LibPath & "\X9Qualifier.chm"
                Help.ShowHelp(Me, helpProv.HelpNamespace, HelpNavigator.KeywordIndex, "Correct All")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens help at the "Convert To UCD 187" keyword on a right click when help is enabled.
    ''' </summary>
    Private Sub B_ConvertToUCD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B_ConvertToUCD.MouseDown
        Dim helpProv As New HelpProvider()
        Dim x9LibPath As String
        If (Not g_nActiveHelpEnable = 0) Then
            If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
                x9LibPath = Application.StartupPath.ToString()
                helpProv.HelpNamespace = x9LibPath & "\X9Qualifier.chm"
                Help.ShowHelp(Me, helpProv.HelpNamespace, HelpNavigator.KeywordIndex, "Convert To UCD 187")
            End If
        End If
    End Sub

    ''' <summary>
    ''' A right click on the analyze-source button shows help; its Click handler above does the
    ''' analysis.
    ''' </summary>
    Private Sub B_AnalyzeSource_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B_AnalyzeSource.MouseDown
        Dim helpProv As New HelpProvider()
        Dim x9LibPath As String
        If (Not g_nActiveHelpEnable = 0) Then
            If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
                x9LibPath = Application.StartupPath.ToString()
                helpProv.HelpNamespace = x9LibPath & "\X9Qualifier.chm"
                Help.ShowHelp(Me, helpProv.HelpNamespace, HelpNavigator.KeywordIndex, "Analyze Source")
            End If
        End If
    End Sub

    ''' <summary>
    ''' A right click on the analyze-destination button shows help at the "Analyze Destination"
    ''' keyword.
    ''' </summary>
    Private Sub B_AnalyzeDestination_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles B_AnalyzeDestination.MouseDown
        Dim helpProv As New HelpProvider()
        Dim x9LibPath As String
        If (Not g_nActiveHelpEnable = 0) Then
            If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
                x9LibPath = Application.StartupPath.ToString()
                helpProv.HelpNamespace = x9LibPath & "\X9Qualifier.chm"
                Help.ShowHelp(Me, helpProv.HelpNamespace, HelpNavigator.KeywordIndex, "Analyze Destination")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens help at the "Correct Image Files" keyword on a right click when help is enabled.
    ''' </summary>
    Private Sub TIFFCorrectFiles_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TIFFCorrectFiles.MouseDown
        Dim helpProv As New HelpProvider()
        Dim x9LibPath As String
        If (Not g_nActiveHelpEnable = 0) Then
            If (e.Button = System.Windows.Forms.MouseButtons.Right) Then
                x9LibPath = Application.StartupPath.ToString()
                helpProv.HelpNamespace = x9LibPath & "\X9Qualifier.chm"
                Help.ShowHelp(Me, helpProv.HelpNamespace, HelpNavigator.KeywordIndex, "Correct Image Files")
            End If
        End If
    End Sub


End Class
