Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports ax9LibFunc

Imports MelsaRia.X9Lib
Imports MelsaRia.Tools.Forms

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ' Setup global definitions

#Region "Correct MICR"

    '*************************************************************
    ' MICR Mismatch correction
    Private Sub CorrectorMicrGo_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles CorrectorMicrGo.Click

        ' Encoding and byte order lists map index 0 to value 1, so the second item gives 2 and no
        ' selection (-1) gives 0. TIFF byte order uses the index as is.
        Dim btsnd_encoding As Integer = C_Encoding.SelectedIndex + 1
        Dim btsnd_byteorder As Integer = C_ByteOrder.SelectedIndex + 1
        Dim btsnd_imgByteOrd As Integer = C_TIFFByteOrder.SelectedIndex

        Dim nSummaryCount As Integer
        Dim Retval As Integer
        Dim pathReportFilename As String
        Dim imagePath As String
        Dim resultsPath As String
        Dim srcfilename = ""
        Dim savedstatus = ""
        Dim NoRepairFilesDir As String = ""
        Dim NoRepairTempFile As String = ""
        Dim NoRepairSrcFile As String = ""
        Dim nRepairedRecordCount As Integer = 0

        Try 'catch all exceptions
            ' Set the active operation state variable
            Retval = CheckForActivity("X9.37 Correct Subset")
            If Retval > 0 Then Exit Sub
            g_nActiveOperation = ACT_NONE

            x9qobj.ProgressStatus = X9ProgressStatus.x9Uninitialized

            ' Either name missing clears every result flag and the status box. A Correct MICR
            ' click then also needs a new Test File.
            If T_Filename.Text.Length = 0 Or T_CorrectMicrDest.Text.Length = 0 Then
                If T_Filename.Text.Length = 0 Then
                    MessageBox.Show("The source filename has not been selected", "X9.37 Correct MICR")
                ElseIf T_CorrectMicrDest.Text.Length = 0 Then
                    MessageBox.Show("The destination filename has not been selected", "X9.37 Correct MICR")
                End If
                g_nActiveCorrectorResult = 0
                g_nActiveQualifierResult = 0
                g_nActiveCorrectTIFFResult = 0
                g_nActiveConversionResult = 0
                g_nActiveAnalysisResult = 0
                T_QualifierStatus.Text = ""
                T_QualifierStatus.BackColor = Color.White
                T_QualifierStatus.ForeColor = Color.Black
                Exit Sub
            End If

            ' Filename extension checks
            srcfilename = System.IO.Path.GetExtension(T_Filename.Text)
            ' The comparison is exact, so only ".TIF" and ".tif" are refused here.
            If (srcfilename = ".TIF" Or srcfilename = ".tif") Then
                MessageBox.Show("Correct MICR cannot be run on TIFF source files.", "X9.37 Correct MICR")
                Exit Sub
            End If

            ' See if Run Batch button is enabled, if not display DemoOnlyMessage and exit.
            If g_nActiveLicenseFlag = 0 Then
                DemoOnlyMessage("X9.37 Correct MICR")
                Exit Sub
            End If

            ' Also check for a minimum license required to run.
            ' Exact operation check is done later
            ' for correct subset we want to make sure the minimum is at least micr repair license to display the 60 day checks
            ' check for correct subset only 
            If g_nAMPLibLicenseFlag < 2 Then
                ' Flag values 0 and 1 stop here. Values 2 to 15 pass this check but stop at the
                ' next one, so only 16 or more reach correction.
                MessageBox.Show(String.Format("This computer is not licensed for X9.37 correction. Please contact Contoso Imaging sales for additional licenses."), "X9.37 Correct MICR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            ' check for correct subset only 
            If g_nAMPLibLicenseFlag < 16 Then
                MessageBox.Show(String.Format("This computer is not licensed for X9.37 MICR correction. Please contact Contoso Imaging sales for additional licenses."), "X9.37 Correct MICR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            '*********************

            ' MICR Mismatch only
            If B_OpMICRMismatch.Checked <> True Then _
                 MessageBox.Show("Select the Qualifier Presets MICR Match option, press Test File to run the qualifier and then try Correct MICR again.",
                 "X9.37 Correct MICR") : Exit Sub
            ' Correction needs a qualifier run done with the MICR Match option on and the bad
            ' character option off.
            If g_nActiveQualifierResult = 0 Then _
                 MessageBox.Show("Please press Test File to run the qualifier and then try Correct MICR again.",
                 "X9.37 Correct MICR") : Exit Sub
            If B_OpBadChars.Checked = True Then _
                 MessageBox.Show("Please uncheck the Bad Character Test Option, press Test File to run the qualifier and then try Correct MICR again.",
                 "X9.37 Correct MICR") : Exit Sub

            ' Make sure the selected working directory exists before going on.
            If VBG.g_ax9workingDir.Length > 0 Then
                imagePath = VBG.g_ax9workingDir
                ' A missing working directory is created. If creation fails, the run stops.
                If IO.Directory.Exists(imagePath) = False Then
                    Try
                        IO.Directory.CreateDirectory(imagePath)
                    Catch
                        MessageBox.Show(String.Format("The working directory specified does not exist. Enter a new value in the Files Setup tab and try again."), "X9.37 Correct MICR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End Try
                End If
            End If

            ' Check that the pick list file from the qualifier run exists, unless qualifier has not been run
            If g_nActiveQualifierResult = 0 And VBG.g_PickFile.Length = 0 Then
                MessageBox.Show("There is no pick list file to use for MICR correction.", "X9.37 Correct MICR")
                Exit Sub
            End If

            ' Set the name of the copy of the pick file that will actually be used.
            NoRepairTempFile = VBG.g_PickFile & ".txt"
            ' A copy of the pick file named with ".txt" added is what the library reads, for
            ' example batch.pick becomes batch.pick.txt. An old copy is deleted first because
            ' CopyFile without the overwrite flag throws if the target already exists.
            If File.Exists(NoRepairTempFile) Then
                Try
                    File.Delete(NoRepairTempFile)
                Catch
                    MessageBox.Show(String.Format("Unable to delete the temporary input pick list file: ") & NoRepairTempFile & ". The file may be in use by another program.", "X9.37 Correct MICR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End Try
            End If

            ' Copy the actual Pick file to the one that will be used by correct MICR
            Try
                My.Computer.FileSystem.CopyFile(VBG.g_PickFile, NoRepairTempFile)
            Catch ex As Exception
                MessageBox.Show(String.Format("There was a problem creating a copy of the input pick list file: ") & NoRepairTempFile & ". The file may be in use by another program.", "X9.37 Correct MICR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End Try

            ' Figure out what the image directory is.
            ' If one is specified in Settings then use it.  
            ' Otherwise use "Images" subfolder in source directory.
            If VBG.g_ax9workingDir.Length = 0 Then
                ' The default is stored back in the globals, so it lasts past this run and later
                ' steps here see the working directory as set. Example: source D:\In\day.x937
                ' gives D:\In\Images.
                VBG.g_ax9workingDir = System.IO.Path.GetDirectoryName(T_Filename.Text) & "\" & "Images"
            End If

            ' Make sure the results directory exists before running X9Qualifier
            If VBG.g_ax9resultsDir.Length > 0 Then
                resultsPath = VBG.g_ax9resultsDir
                If IO.Directory.Exists(resultsPath) = False Then
                    Try
                        IO.Directory.CreateDirectory(resultsPath)
                    Catch
                        MessageBox.Show(String.Format("The results directory specified does not exist. Reenter a new value in the Files Setup tab and try again."), "X9.37 Correct MICR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End Try
                End If
            End If

            ' Make sure the target output file doesn't exist before starting.
            If System.IO.File.Exists(T_CorrectMicrDest.Text) Then
                Try
                    System.IO.File.Delete(T_CorrectMicrDest.Text)
                Catch
                    MessageBox.Show(String.Format("Unable to delete destination filename: ") & T_CorrectMicrDest.Text & ". The file may be in use by another program.", "X9.37 Correct MICR", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End Try
            End If

            ' When the last qualifier run counted no nonconforming items, the library is not
            ' called and the source is copied unchanged. The "no mismatches" message shows even
            ' when the copy fails.
            If g_nLastNonConformingCount = 0 Then
                ' There are no non-conformities so do a simple file copy.
                Try
                    My.Computer.FileSystem.CopyFile(T_Filename.Text, T_CorrectMicrDest.Text)
                    srcfilename = "MICR correction was successful."
                    T_QualifierStatus.Text = srcfilename
                    T_QualifierStatus.BackColor = Color.LightGreen
                Catch ex As Exception
                    srcfilename = "MICR correction was successful but there was a problem creating the destination file."
                    T_QualifierStatus.Text = srcfilename
                    T_QualifierStatus.BackColor = Color.LightYellow
                End Try
                MessageBox.Show("There were no MICR mismatches in the source X9.37 file.",
                 "X9.37 Correct MICR")
                Exit Sub
            End If

            ' Figure out the results directory.
            ' If one is specified in Settings then use it.  
            ' Otherwise use the "Results" subfolder in the source directory
            If VBG.g_ax9resultsDir.Length = 0 Then
                ' The default results directory is the Results subfolder beside the source, stored
                ' back in the globals.
                VBG.g_ax9resultsDir = System.IO.Path.GetDirectoryName(T_Filename.Text) & "\" & "Results"
            End If

            ' Figure out what the image directory is.
            ' If one is specified in Settings then use it.  
            ' Otherwise use "Images" subfolder in source directory.
            If VBG.g_ax9workingDir.Length = 0 Then
                imagePath = System.IO.Path.GetDirectoryName(T_Filename.Text) & "\" & "Images"
                ' Setting the working directory needs to happen prior to building final file name.
                ' We should not set it unless specified in Settings unless we want the Images subfolder.
                x9qobj.WorkingDirectory = ""
            Else
                imagePath = VBG.g_ax9workingDir
                ' Set the image file working directory
                x9qobj.WorkingDirectory = imagePath
            End If

            '*****************************
            ' Load the filenames and let the user know we are ready to go
            srcfilename = "Starting X9.37 MICR Correction ..."
            T_QualifierStatus.Text = srcfilename
            T_QualifierStatus.BackColor = Color.White
            T_QualifierStatus.ForeColor = Color.Black

            '*****************************
            ' MICR Mismatch Corrector Execution
            '*****************************

            NoRepairSrcFile = T_Filename.Text

            ' Freeze the input window options for the duration of this run.
            QualifierGo.Enabled = False
            ' The run buttons stay off while the library runs and come back after the progress
            ' dialog closes.
            CorrectorGoAll.Enabled = False
            CorrectorGoBadChar.Enabled = False

            ' Value 5 marks MICR correction in progress until the reset to 0 at the end.
            g_nActiveOperation = ACT_CORRECTMICR

            ' Cleared so the count from the earlier qualifier run is not reused after correction.
            g_nLastNonConformingCount = 0

            ' Enable corrected TIFF File image cross-reference check
            x9qobj.RepairImages = False
            If x9qobj.RepairImages = True Then
            End If

            ' Set the image file working directory
            If VBG.g_ax9workingDir.Length = 0 Then
                imagePath = ""
            Else
                imagePath = VBG.g_ax9workingDir
            End If
            x9qobj.WorkingDirectory = imagePath

            ' Set the destination (OutputFile) file for the qualified file
            x9qobj.DestinationFile = ""
            ' If the library refuses the path, the destination is left empty instead of stopping
            ' the run.
            Try
                x9qobj.DestinationFile = T_CorrectMicrDest.Text
            Catch
                x9qobj.DestinationFile = ""
            End Try

            ' Set the name of the Suspects file
            BuildSuspectsFilename()

            ' Set the name of the report file
            BuildReportFilename()

            ' Setup the picklist and report file names
            x9qobj.PickFile = VBG.g_PickFile
            x9qobj.ReportFile = VBG.g_ReportFile
            x9qobj.AnalysisFile = VBG.g_AnalysisFile

            '****************************
            ' Make sure the 6.1/6.8 variables are set
            nInitObjectRec61and68Settings()

            Dim PD As ProgressDialog = New ProgressDialog(x9qobj)
            PD.progressFunc(0, 0, "")
            PD.Show(Me)
            ' MicrCorrection runs on the UI thread and returns only when done, so the dialog is
            ' painted now. Progress then goes through the callback instead of the library's own
            ' dialog.
            PD.Refresh()
            x9qobj.ShowProgressDialog = False
            x9qobj.ProgressCallback = AddressOf PD.progressFunc

            Me.Cursor = Cursors.WaitCursor

            'Call the MICR Correct function
            Retval = x9qobj.MicrCorrection(NoRepairSrcFile, NoRepairTempFile)

            Me.Cursor = Cursors.Default

            ' Close the progress dialog
            PD.Close()
            PD.Dispose()

            'Unfreeze the options window
            QualifierGo.Enabled = True
            CorrectorGoAll.Enabled = True
            CorrectorGoBadChar.Enabled = True

            ' Evaluate results
            If Retval = 0 Then
                srcfilename = "MICR correction was successful."
                T_QualifierStatus.Text = srcfilename
                T_QualifierStatus.BackColor = Color.LightGreen
                MessageBox.Show("Completed successfully.", "X9.37 Correct MICR")

                If nSummaryCount > 0 Then
                    MessageBox.Show(savedstatus, "X9.37 Correct MICR Report")
                End If
            ElseIf Retval = X9Code.x9CorrectXtdAuxOnusError Or Retval = X9Code.x9CorrectUnprintable Or
                   Retval = X9Code.x9CorrectNonConform Or Retval = X9Code.x9CorrectNotBalance Then
                ' These four codes count as success with warnings and show a yellow status. Any
                ' other nonzero code is a failure.
                srcfilename = "MICR correction was successful with some issues."
                If Retval = X9Code.x9CorrectNonConform Then
                    srcfilename = "MICR correction was successful but destination file may not conform."
                ElseIf Retval = X9Code.x9CorrectXtdAuxOnusError Then
                    srcfilename = "MICR correction was successful but destination file may not balance."
                ElseIf Retval = X9Code.x9CorrectNotBalance Then
                    srcfilename = "MICR correction was successful but destination file may not balance."
                ElseIf Retval = X9Code.x9CorrectUnprintable Then
                    srcfilename = "MICR correction was successful but destination file may not print."
                End If
                T_QualifierStatus.Text = srcfilename
                T_QualifierStatus.BackColor = Color.LightYellow
                x9qobj.GetMessage(Retval, srcfilename)
                If Retval = X9Code.x9CorrectNonConform Then
                    srcfilename = "May not conform to Annex F and/or X9.100-181."
                End If
                MessageBox.Show("Completed successfully.", "X9.37 Correct MICR")
                If nSummaryCount > 0 Then
                    MessageBox.Show(savedstatus, "X9.37 Correct MICR")
                End If
            Else
                ' The library text for the code becomes the status and the failure message.
                x9qobj.GetMessage(Retval, srcfilename)
                T_QualifierStatus.Text = srcfilename
                T_QualifierStatus.BackColor = Color.White
                T_QualifierStatus.ForeColor = Color.Black
                ' Include any lower level error messages if there are any
                MessageBox.Show("The Correct MICR operation experienced the following AX9Lib problem: " & srcfilename, "X9.37 Correct MICR Failed",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                If savedstatus.Length > 0 Then
                    MessageBox.Show(savedstatus, "X9.37 Correct MICR Failed")
                End If
            End If

            ' What are the active results now?
            If g_nActiveLicenseFlag > 0 Then
                '** All operations passed, new modifications **
                g_nActiveCorrectorResult = 1
                ' Clearing the qualifier result means another Correct MICR click stops at the Test
                ' File prompt until the qualifier runs again.
                g_nActiveQualifierResult = 0
                g_nActiveCorrectTIFFResult = 0
                g_nActiveConversionResult = 0
                g_nActiveAnalysisResult = 0
                CopyResultsFiles()
            Else
                g_nActiveCorrectorResult = 0
                g_nActiveQualifierResult = 0
                g_nActiveCorrectTIFFResult = 0
                g_nActiveConversionResult = 0
                g_nActiveAnalysisResult = 0
            End If

            ' Copy to .sum file
            If nSummaryCount > 0 Then
                ' With no results directory, the summary goes to the working directory or the
                ' Images folder, and the results directory is then set to the Results folder.
                ' Example: D:\In\Results with source day.x937 gives D:\In\Results\day.x937.sum.
                If VBG.g_ax9resultsDir.Length = 0 Then
                    If VBG.g_ax9workingDir.Length = 0 Then
                        resultsPath = System.IO.Path.GetDirectoryName(T_Filename.Text) & "\" & "Images"
                    Else
                        resultsPath = VBG.g_ax9workingDir
                    End If
                    VBG.g_ax9resultsDir = System.IO.Path.GetDirectoryName(T_Filename.Text) & "\" & "Results"
                Else
                    resultsPath = VBG.g_ax9resultsDir
                End If
                pathReportFilename = resultsPath & "\" & System.IO.Path.GetFileName(T_Filename.Text) & ".sum"
                Try
                    System.IO.File.Delete(pathReportFilename)
                    FileOpen(1, pathReportFilename, OpenMode.Binary)
                    FilePut(1, savedstatus)
                    FileClose(1)
                Catch
                    MessageBox.Show("There was a problem creating the summary file.", "X9.37 Correct MICR")
                End Try
            End If '** nSummaryCount

            ' If repairs were made to create this file then delete the version before repairs were made.
            If nRepairedRecordCount > 0 Then
                My.Computer.FileSystem.DeleteFile(NoRepairSrcFile)
                My.Computer.FileSystem.DeleteDirectory(NoRepairFilesDir, DeleteDirectoryOption.DeleteAllContents)
            End If

            ' Reset for use by qualifier in case it was changed by MICR correction
            g_nActiveOperation = ACT_NONE

        Catch ex As System.Exception
            Cursor = Cursors.Default
            g_nActiveOperation = ACT_NONE
            QualifierGo.Enabled = True
            CorrectorGoAll.Enabled = True
            CorrectorGoBadChar.Enabled = True
            ' Process exception by displaying message
            MessageBox.Show("Error. " & ex.Message)
        End Try
        ' End try catch block
    End Sub

#End Region

#Region "General menu operation"

    '*********************************************************************
    ' Show library modules, module log entries and errors to the user.

    Private Sub MenuDiagnostics_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles MenuDiagnostics.Click

        Try
            Dim dllModuleList As String() = x9qobj.CurrentModules(True)
            Dim sLine As String
            Dim formDiagnostics As New RtfForm
            formDiagnostics.Text = "Diagnostics"
            formDiagnostics.WordWrap = False

            formDiagnostics.AppendLine("** Run Setup->Clean Working Directory if too many results, and redo Test File **")
            formDiagnostics.AppendLine("")

            ' Add the Working and Current directories
            formDiagnostics.AppendLine(String.Format("Working Directory: {0}", VBG.g_ax9workingDir))
            formDiagnostics.AppendLine(String.Format("Current Directory: {0}", Environment.CurrentDirectory))
            formDiagnostics.AppendLine("")

            ' Add DLL modules info:
            ' DLLs and modules key
            formDiagnostics.AppendLine("DLL Modules currently loaded")
            For Each sLine In dllModuleList
                ' GetVersionInfo throws for a path that does not exist, and any exception here
                ' ends the whole diagnostics view with one message.
                Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(sLine)
                formDiagnostics.AppendLine(String.Format("{0} {1}{2}", sLine, vbTab, fvi.FileVersion))
            Next

            ' Add Module Log information
            Dim sLogName As String = Path.Combine(VBG.g_ax9workingDir, "ax9lib.log")
            Dim bFoundLogs As Boolean = False
            formDiagnostics.AppendLine("")
            formDiagnostics.AppendLine("Modules found in " & sLogName)
            If File.Exists(sLogName) Then
                For Each sLine In File.ReadAllLines(sLogName)
                    ' Only log lines containing "module" in any letter case are listed. A log with
                    ' none of them shows "No module log found".
                    If sLine.ToLower.Contains("module") Then
                        formDiagnostics.AppendLine(sLine)
                        bFoundLogs = True
                    End If
                Next
                If bFoundLogs = False Then
                    formDiagnostics.AppendLine("No module log found")
                End If
            Else
                formDiagnostics.AppendLine("No logs")
            End If

            ' Add Error Log information
            Dim sErrName As String = Path.Combine(VBG.g_ax9workingDir, "ax9lib.err")
            formDiagnostics.AppendLine("")
            formDiagnostics.AppendLine(sErrName)
            If File.Exists(sErrName) Then
                ' The error log is shown in full.
                For Each sLine In File.ReadAllLines(sErrName)
                    formDiagnostics.AppendLine(sLine)
                Next
            Else
                formDiagnostics.AppendLine("No errors")
            End If

            formDiagnostics.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Unable to run diagnostics. " & ex.Message)
        End Try
    End Sub

    Private Sub MenuItemLicAgreement_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles MenuItemLicAgreement.Click
        Try
            ' Display the License form
            Dim newlicenseform = New RtfForm
            newlicenseform.Text = "X9 Qualifier License"
            ' A relative file name is resolved against the current directory, which the
            ' diagnostics view shows.
            newlicenseform.rtbLicense.LoadFile("X9QUALIFIER_LICENSE.rtf")
            newlicenseform.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("Unable to view license. " & ex.Message)
        End Try
    End Sub

    Private Sub MenuItemDistLicense_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles MenuItemDistLicense.Click
        Dim DLD As New DistributedLicenseForm
        ' Do not prompt to restart dialog again.
        DLD.SaveRequiresRestart = False

        ' Show the dialog
        If DLD.ShowDialog() = DialogResult.OK Then
            ' Refresh x9q library with new licenses.
            If DLD.DistributedEnabled Then
                x9qobj.RefreshLicense(DLD.PrimaryFolder, DLD.SecondaryFolder)
            Else
                x9qobj.RefreshLicense("", "")
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Bit flags 1, 2 and 4 that combine with Or. STAP_ALLOW_NONCLIENT Or STAP_ALLOW_CONTROLS gives
    ''' 3.
    ''' </summary>
    Enum ThemeAppProperties
        STAP_ALLOW_NONCLIENT = (1 << 0)
        STAP_ALLOW_CONTROLS = (1 << 1)
        STAP_ALLOW_WEBCONTENT = (1 << 2)
    End Enum

End Class

''' <summary>
''' Holds paths and flags that MainForm reads and writes during a run. String fields start unset.
''' </summary>
Public Class vbax9globals

    Public g_originalDir As String
    Public g_ax9workingDir As String
    Public g_ax9resultsDir As String
    Public g_ReportFile As String
    Public g_PickFile As String
    Public g_AnalysisFile As String
    Public g_strX9Viewer As String
    Public g_strXMLViewer As String
    Public g_strTextViewer As String
    Public g_LogFile As String
    Public g_LogEnable As Boolean
    Public g_GUIMode As Integer
    Public g_DebugMode As Integer = 0

    Public g_AlternateINI As String

    Public g_defaultSettings As Integer

    Public Sub logMessage(ByVal msg As String)
        Dim logStream As FileStream
        Dim logfileWriter As StreamWriter
        Dim [lib] As Integer
        Dim pathLogFileName As String = ""
        ' Len returns 0 for an unset name, so an unset log file name counts as empty.
        Dim lenPath As Integer = Len(g_LogFile)

        ' Log file name with path mode - look for a : within the name.
        If lenPath > 3 Then
            For [lib] = 0 To lenPath - 1
                If g_LogFile.Chars([lib]) = ":" Then
                    If g_LogFile.Chars([lib] + 1) = "\" Then
                        pathLogFileName = g_LogFile
                    Else
                        [lib] = [lib] + 1
                    End If
                    [lib] = lenPath  ' do early exit
                End If
            Next
        End If
        ' Check for log file name with no path mode
        If pathLogFileName = "" And lenPath > 0 Then
            ' A bare name is joined to the start directory, adding a backslash only if missing:
            ' D:\App and x9.log give D:\App\x9.log. With no start directory there is no path, and
            ' the message is not written.
            lenPath = Len(g_originalDir)
            If lenPath > 0 Then
                If g_originalDir.Chars(lenPath - 1) = "\" Then
                    pathLogFileName = g_originalDir & g_LogFile
                Else
                    pathLogFileName = g_originalDir & "\" & g_LogFile
                End If
            End If
        End If
        ' Open the log file
        If g_LogEnable = True And pathLogFileName <> "" Then
            Try
                ' Append mode creates the file if it does not exist.
                logStream = New FileStream(pathLogFileName, FileMode.Append)
                logfileWriter = New StreamWriter(logStream)
                ' Lines are split on LF only, so the CR of a CRLF pair stays at the end of each
                ' piece. Each piece is written indented by five spaces.
                Dim msg_split As Array = msg.Split(Chr(10))
                For [lib] = 0 To msg_split.GetLength(0) - 1
                    ' Did the messages have a line feed?
                    logfileWriter.WriteLine("     " + msg_split.GetValue([lib]))
                Next
                logfileWriter.Close()
                logStream.Close()
            Catch ex As System.IO.FileNotFoundException
                MessageBox.Show("Log File Creation Failure: " & pathLogFileName, "X9Qualifier Log Message Error")
            Catch ex As System.IO.IOException
                MessageBox.Show("General I/O Exception with log file: " & pathLogFileName, "X9Qualifier Log Message Error")
            End Try
        End If
    End Sub

End Class
