' Runs the TIFF/JPEG correct-or-repair panel of the main form. The button handler picks a mode,
' checks the license flags, and parses the source and destination text boxes into folder, name and
' extension. It then hands either one file or every matching file in the source folder to x9qobj's
' TIFFCorrect or TIFFImageCorrect. The browse handlers fill the two text boxes from shared dialogs
' and clear the g_nActive result flags. The two view routines open a file in an external viewer,
' but only after a run has set g_nActiveCorrectTIFFResult to 1.
Imports System.IO
Imports System.Environment
Imports System.Runtime.InteropServices

Imports MelsaRia.Ax9LibNet
Imports MelsaRia.X9Lib
Imports MelsaRia.Tools

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ' The "ZalleFen" image functions are the AMPLib imaging tier that GetAMPLibLicenses sets.
    ReadOnly Property g_nZalleFenLicenseFlag As Integer
        Get
            ' The shared flag is read on every access and nothing is cached, so callers always see
            ' its current value.
            Return g_nAMPLibLicenseFlag
        End Get
    End Property

    ''' <summary>
    ''' A doRepair of 0 selects TIFFCorrect and the word "Correct"; any other value selects
    ''' TIFFImageCorrect and "Repair". Every validation failure shows a message and returns before
    ''' g_nActiveOperation becomes ACT_CONVERT. Past that point, the method always finishes by
    ''' resetting the result flags and re-enabling the button.
    ''' </summary>
    Private Sub TIFFCorrectOrRepairFiles(ByVal doRepair As Integer)
        Dim szStatus = ""
        Dim szDescription = ""
        Dim szActionDescription = ""

        Dim szSourcePath = ""
        Dim szSourceDrive = ""
        Dim szSourceFn = ""
        Dim szSourceExt = ""
        Dim szDestPath = ""
        Dim szDestDrive = ""
        Dim szDestFn = ""
        Dim szDestExt = ""
        Dim szSourceFileDest = ""

        Dim rc As Integer = 0
        Dim nLen As Integer
        Dim fileCount As Integer = 0
        ' Set to 1 for each directory entry that passes the extension filter, and reset to 0
        ' before each entry is tested.
        Dim doExec As Integer = 0
        ' Holds the first nonzero code from the directory loop so that a failure is not hidden
        ' when a later file succeeds.
        Dim failRc As Integer = 0
        Dim failStatus = ""

        ' A positive result from CheckForActivity ends the call before any form state is changed.
        If (CheckForActivity("TIFF Conversion") > 0) Then
            Return
        End If

        ' The operation and progress status are cleared first, so every early return below leaves
        ' the form idle.
        g_nActiveOperation = ACT_NONE
        x9qobj.ProgressStatus = X9ProgressStatus.Unknown

        If (doRepair = 0) Then
            szActionDescription = "Correct"
        Else
            szActionDescription = "Repair"
        End If
        szDescription = "TIFF/JPEG " & szActionDescription & " Files"

        ' Both fields are required. When both are empty, only the source message is shown.
        ' Clearing g_nActiveCorrectTIFFResult here makes the view routines do nothing until a
        ' later run completes.
        If (T_TIFFCorrectorSource.Text.Length = 0 Or T_TIFFCorrectorDest.Text.Length = 0) Then
            If (T_TIFFCorrectorSource.Text.Length = 0) Then
                MessageBox.Show("The source filename has not been selected", szDescription)
            ElseIf (T_TIFFCorrectorDest.Text.Length = 0) Then
                MessageBox.Show("The destination filename has not been selected", szDescription)
            End If
            g_nActiveCorrectTIFFResult = 0
            T_QualifierStatus.Text = ""
            T_QualifierStatus.BackColor = Color.White
            T_QualifierStatus.ForeColor = Color.Black
            g_nActiveCorrectorResult = 0
            g_nActiveQualifierResult = 0
            g_nActiveOperation = ACT_NONE
            TIFFCorrectFiles.Enabled = True

            Return
        End If

        If (g_nActiveLicenseFlag = 0) Then
            DemoOnlyMessage("TIFF/JPEG " & szActionDescription & " Files")
            Return
        End If
        ' The ZalleFen flag must be at least 2; this gate is separate from the general license flag
        ' checked above.
        If (g_nZalleFenLicenseFlag < 2) Then
            szStatus = String.Format("This computer is not licensed for ZalleFen image functions. Please contact MelsaRia sales for license information and try again.")
            MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' For example, "D:\in\*.tif" gives the root "D:\", the folder "D:\in", the name "*" and
        ' the extension ".tif".
        szSourceDrive = Path.GetPathRoot(T_TIFFCorrectorSource.Text)
        szSourcePath = Path.GetDirectoryName(T_TIFFCorrectorSource.Text)
        szSourceFn = Path.GetFileNameWithoutExtension(T_TIFFCorrectorSource.Text)
        szSourceExt = Path.GetExtension(T_TIFFCorrectorSource.Text)
        ' For a bare root such as "D:\", GetDirectoryName yields Nothing, which VB's = treats as
        ' equal to "", so the root is used instead. A relative name such as "a.tif" has neither a
        ' folder nor a root and is rejected just below.
        If (szSourcePath = "") Then
            szSourcePath = szSourceDrive
        End If
        If (szSourcePath = "") Then
            szStatus = String.Format("The source directory is not specified. Please reenter and try again.")
            MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        nLen = szSourcePath.Length
        ' Adds a trailing separator so that later concatenation with a file name forms a valid
        ' path; "D:\in" becomes "D:\in\".
        If (szSourcePath.Chars(nLen - 1) <> Path.DirectorySeparatorChar) Then
            szSourcePath = szSourcePath & System.IO.Path.DirectorySeparatorChar
        End If
        If (Directory.Exists(szSourcePath) = False) Then
            szStatus = String.Format("The source directory does not exist. Please reenter the source directory/filename and try again.")
            MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Parses the destination the same way as the source, so the two can be compared part by
        ' part below.
        szDestDrive = Path.GetPathRoot(T_TIFFCorrectorDest.Text)
        szDestPath = Path.GetDirectoryName(T_TIFFCorrectorDest.Text)
        szDestFn = Path.GetFileNameWithoutExtension(T_TIFFCorrectorDest.Text)
        szDestExt = Path.GetExtension(T_TIFFCorrectorDest.Text)
        If (szDestPath = "") Then
            szDestPath = szDestDrive
        End If
        If (szDestPath = "") Then
            szStatus = String.Format("The destination directory is not specified. Please reenter and try again.")
            MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' A destination with no extension is treated as a folder. "E:\out\batch" becomes the
        ' folder "E:\out\batch\" with an empty name, so an extensionless output file name cannot
        ' be given.
        If ((szDestExt.Length = 0) AndAlso (szDestFn.Length > 0)) Then
            szDestPath = szDestPath & szDestFn & "\"
            szDestFn = ""
        End If

        nLen = szDestPath.Length
        If (szDestPath.Chars(nLen - 1) <> Path.DirectorySeparatorChar) Then
            szDestPath = szDestPath & System.IO.Path.DirectorySeparatorChar
        End If
        ' CreateDirectory also creates any missing parent folders. Any exception aborts the run
        ' before anything is processed.
        If (Directory.Exists(szDestPath) = False) Then
            Try
                Directory.CreateDirectory(szDestPath)
            Catch ex As Exception
                szStatus = String.Format("The destination folder specified does not exist and cannot be created. Reenter a new value and try again.")
                MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
        End If

        ' A wildcard source cannot write many outputs into one named file. For example, source
        ' "D:\in\*.tif" with destination "E:\out\one.tif" is refused here.
        If (((szSourceFn = "*") Or (szSourceFn = ".*")) AndAlso (szDestFn.Length > 0) And (szDestExt.Length > 0) AndAlso (szDestFn <> "*")) Then
            szStatus = String.Format("There is a mismatch between the number of source and destination files. Please correct and try again.")
            MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The name is empty when the source ends in a separator or is just an extension, such as
        ' "D:\in\.tif".
        If (szSourceFn = "") Then
            szStatus = String.Format("There is no source filename or wildcard (*). Please correct and try again.")
            MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' In batch mode each output takes its input's file name, so a shared folder would point
        ' every output at its own input. The folder comparison ignores case.
        If ((szSourcePath.ToLower() = szDestPath.ToLower()) And (szSourceFn.Contains("*") Or (szSourceExt = ".*"))) Then
            szStatus = String.Format("The source and destination paths must be different. Please correct and try again.")
            MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' For a single file, the same folder, name and extension (ignoring case) would mean
        ' reading and writing the same path.
        If ((szSourcePath.ToLower() = szDestPath.ToLower()) And (szSourceFn.ToLower() = szDestFn.ToLower()) And (szSourceExt.ToLower() = szDestExt.ToLower())) Then
            szStatus = String.Format("The source and destination files must be different. Please correct and try again.")
            MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Marks the form busy and disables the button so that it cannot start a second run.
        ' g_nTIFFCorrectDirEnable is set to 1, and the directory loop stops if it reads 0.
        g_nActiveOperation = ACT_CONVERT

        TIFFCorrectFiles.Enabled = False
        g_nTIFFCorrectDirEnable = 1

        ' Only a name of exactly "*" or an extension of exactly ".*" selects the directory scan.
        ' "img*.tif" has the name "img*" and so is passed to the single-file call as written.
        If ((szSourceFn <> "*") And (szSourceExt <> ".*")) Then
            ' An empty or "*" destination name keeps the source's file name in the destination
            ' folder. For example, "D:\in\a.tif" to "E:\out" gives "E:\out\a.tif".
            If ((szDestFn = "") Or (szDestFn = "*")) Then
                szSourceFileDest = Path.Combine(szDestPath, Path.GetFileName(T_TIFFCorrectorSource.Text))
            Else
                szSourceFileDest = T_TIFFCorrectorDest.Text
            End If
            T_QualifierStatus.BackColor = Color.White
            T_QualifierStatus.ForeColor = Color.Black
            ' An exception from either call is turned into rc -1, which goes down the same failure
            ' path as a nonzero return.
            Try
                If (doRepair = 0) Then
                    rc = x9qobj.TIFFCorrect(T_TIFFCorrectorSource.Text, szSourceFileDest, 1)
                Else
                    rc = x9qobj.TIFFImageCorrect(T_TIFFCorrectorSource.Text, szSourceFileDest, 1)
                End If
            Catch ex As Exception
                rc = -1
            End Try
            If (rc = 0) Then
                szStatus = "Conversion was successful."
                T_QualifierStatus.Text = szStatus
                T_QualifierStatus.BackColor = Color.LightGreen
                MessageBox.Show("Completed successfully.", szDescription)
            Else
                ' LastResult and LastMessage are read right after the failed call, while they
                ' still describe it.
                szStatus = String.Format("Conversion failed with an error of: {0} ({1}), {2}", x9qobj.LastResult, rc, x9qobj.LastMessage)
                MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                T_QualifierStatus.Text = szStatus
                T_QualifierStatus.BackColor = Color.MistyRose
            End If
        Else
            ' Batch mode. The name part of the source pattern is not used here: "D:\in\abc.*"
            ' processes the whole folder, and only the extension filters files.
            Dim dirInfo As DirectoryInfo
            Try
                dirInfo = New System.IO.DirectoryInfo(szSourcePath)
            Catch ex As Exception
                szStatus = String.Format("The source directory does not exist. Please reenter the source directory/filename and try again.")
                MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                TIFFCorrectFiles.Enabled = True
                Return
            End Try
            ' The progress window is modeless and in Marquee style, so it shows activity and a
            ' running count rather than a percentage. Setting Value has no visible effect in this
            ' style.
            Dim actionProgress As CorrectProgress = New CorrectProgress()
            actionProgress.CorrectTIFFProgressBar.Style = ProgressBarStyle.Marquee
            actionProgress.CorrectTIFFProgressCount.Text = Format(0)
            actionProgress.CorrectTIFFProgressBar.MarqueeAnimationSpeed = 100
            actionProgress.CorrectTIFFProgressBar.Value = 1
            actionProgress.CorrectTIFFFilename.Text = ""
            actionProgress.Show()
            actionProgress.CorrectTIFFProgressBar.Visible = True

            T_QualifierStatus.Text = szActionDescription & "ing files ..."
            Dim fileInfo As FileInfo()
            Try
                fileInfo = dirInfo.GetFiles()
            Catch ex As Exception
                actionProgress.CorrectTIFFProgressBar.MarqueeAnimationSpeed = 0
                actionProgress.Hide()
                actionProgress.Dispose()
                szStatus = String.Format("The source directory cannot be read. Please reenter the source directory/filename and try again.")
                MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                g_nActiveOperation = ACT_NONE
                TIFFCorrectFiles.Enabled = True
                Return
            End Try
            fileCount = 0
            ' szStatus is reused to hold each file's upper-cased extension. With ".*", every file
            ' is taken except the listed extensions; "scan.jpg" runs and "notes.txt" is skipped.
            ' Otherwise only an exact match runs: with ".tif", "A.TIF" runs and "b.tiff" is
            ' skipped.
            For Each thisFile As FileInfo In fileInfo
                doExec = 0
                szStatus = thisFile.Extension.ToUpper()
                If (szSourceExt = ".*") Then
                    doExec = 1
                    If (szStatus = "..") Then
                        doExec = 0
                    End If
                    If (szStatus = ".XML") Then
                        doExec = 0
                    End If
                    If (szStatus = ".TXT") Then
                        doExec = 0
                    End If
                    If (szStatus = ".DOC") Then
                        doExec = 0
                    End If
                    If (szStatus = ".XLS") Then
                        doExec = 0
                    End If
                    If (szStatus = ".LST") Then
                        doExec = 0
                    End If
                    If (szStatus = ".INI") Then
                        doExec = 0
                    End If
                End If
                ' No file extension can equal ".*", so this test only matters when a specific
                ' extension was given.
                If (szStatus = szSourceExt.ToUpper()) Then
                    doExec = 1
                End If
                ' rc is overwritten for each file; the first failure is kept in failRc for the
                ' summary below. If nothing matches, rc stays 0 and the summary reports 0 files.
                If (doExec > 0) Then
                    ' fileCount counts attempts, so files that fail are included in the totals
                    ' shown later.
                    fileCount = fileCount + 1
                    szStatus = thisFile.FullName
                    actionProgress.CorrectTIFFSourceLabel.Text = String.Format(szActionDescription & "ing File:", fileCount)
                    szStatus = thisFile.FullName
                    ' In batch mode the output is always the destination folder plus the input's
                    ' file name. Any destination file name in the text box is ignored.
                    szSourceFileDest = szDestPath & Path.GetFileName(szStatus)
                    actionProgress.CorrectTIFFFilename.Text = thisFile.FullName
                    Try
                        If (doRepair = 0) Then
                            rc = x9qobj.TIFFCorrect(thisFile.FullName, szSourceFileDest, 1)
                        Else
                            rc = x9qobj.TIFFImageCorrect(thisFile.FullName, szSourceFileDest, 1)
                        End If
                    Catch ex As Exception
                        rc = -1
                    End Try
                    ' The error text is captured immediately, because the next call overwrites
                    ' LastResult and LastMessage.
                    If ((rc <> 0) AndAlso (failRc = 0)) Then
                        failRc = rc
                        failStatus = String.Format("Conversion failed with an error of: {0} ({1}), {2}", x9qobj.LastResult, rc, x9qobj.LastMessage)
                    End If
                    actionProgress.CorrectTIFFProgressCount.Text = "Image Number: " & Format(fileCount)
                    ' Lets the progress window repaint and gives other UI handlers a chance to run
                    ' while the loop continues, for example to clear g_nTIFFCorrectDirEnable.
                    Application.DoEvents()
                End If
                ' Polled after every directory entry, including skipped ones, so a stop takes
                ' effect before the next file.
                If (g_nTIFFCorrectDirEnable = 0) Then
                    rc = -2
                    Exit For
                End If
            Next
            ' rc holds only the last file's code. If file 1 fails with 5 and file 2 succeeds, rc
            ' becomes 5 here. If the last file failed, its own code is kept instead.
            If (rc = 0) Then
                rc = failRc
            End If
            actionProgress.CorrectTIFFProgressBar.MarqueeAnimationSpeed = 0
            actionProgress.Hide()
            actionProgress.Dispose()

            ' A stop (-2) still reports the number of files attempted before the loop ended.
            If (rc = 0) Then
                szStatus = "Conversion was successful."
                T_QualifierStatus.Text = szStatus
                T_QualifierStatus.BackColor = Color.LightGreen
                szStatus = String.Format("{0} Files Completed Successfully", fileCount)
                MessageBox.Show(szStatus, szDescription)
            ElseIf (rc = -2) Then
                szStatus = "Conversion was terminated."
                T_QualifierStatus.Text = szStatus
                T_QualifierStatus.BackColor = Color.LightYellow
                szStatus = String.Format("{0} Files Completed Successfully", fileCount)
                MessageBox.Show(szStatus, szDescription)
            ElseIf (rc = -1) Then
                szStatus = "Conversion failed within call to the COM object."
                MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                T_QualifierStatus.Text = szStatus
                T_QualifierStatus.BackColor = Color.MistyRose
            Else
                szStatus = String.Format("Conversion failed with an error of: {0} ({1}), {2}", x9qobj.LastResult, rc, x9qobj.LastMessage)
                ' When the deciding code is the first failure, its saved text replaces the message
                ' built from the current LastResult.
                If (rc = failRc) Then szStatus = failStatus
                MessageBox.Show(szStatus, szDescription, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                T_QualifierStatus.Text = szStatus
                T_QualifierStatus.BackColor = Color.MistyRose
            End If
        End If

        ' Any run that reaches this point sets g_nActiveCorrectTIFFResult to 1, whether it
        ' succeeded or not, which enables the view routines.
        g_nActiveCorrectTIFFResult = 1
        g_nActiveCorrectorResult = 0
        g_nActiveQualifierResult = 0
        g_nActiveOperation = ACT_NONE

        TIFFCorrectFiles.Enabled = True

        Return

    End Sub

    ''' <summary>
    ''' The B_TIFFCorrectRepairImages check box chooses repair (1) or correct (0). Any exception
    ''' escaping the run is shown here instead of reaching the form.
    ''' </summary>
    Private Sub TIFFCorrectFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TIFFCorrectFiles.Click
        Try
            If (B_TIFFCorrectRepairImages.Checked = True) Then
                TIFFCorrectOrRepairFiles(1)
            Else
                TIFFCorrectOrRepairFiles(0)
            End If
        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try
        Return
    End Sub

    Private Sub SourceTIFFCorrectPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SourceTIFFCorrectPath.Click
        Dim tempPath = ""
        Dim sourceFileFilter As OpenFileDialog

        sourceFileFilter = New OpenFileDialog()
        Try
            ' In single-file mode the shared open dialog is used. Otherwise a folder dialog stores
            ' "<folder>\*.*", which makes the next run take the directory branch.
            If (B_TIFFCorrectSingleFile.Checked = True) Then
                g_ofdTIFFCorrectSelectSource.Title = "Select Source File"
                g_ofdTIFFCorrectSelectSource.Filter = "TIF Files|*.*|JPG Files|*.*|All Files|*.*"
                Try
                    ' If parsing the current text throws, the dialog fields not yet set are left
                    ' at their previous values.
                    tempPath = Path.GetDirectoryName(T_TIFFCorrectorSource.Text)
                    g_ofdTIFFCorrectSelectSource.InitialDirectory = tempPath
                    tempPath = Path.GetFileName(T_TIFFCorrectorSource.Text)
                    g_ofdTIFFCorrectSelectSource.FileName = tempPath
                Catch ex As Exception
                    tempPath = ""
                End Try
                If g_ofdTIFFCorrectSelectSource.ShowDialog() = DialogResult.OK Then
                    T_TIFFCorrectorSource.Text = g_ofdTIFFCorrectSelectSource.FileName
                End If
            Else
                g_fbdTIFFCorrectSelectSourceDir.Description = "Select Source File Directory"
                g_fbdTIFFCorrectSelectSourceDir.RootFolder = Environment.SpecialFolder.MyComputer
                ' For a stored "D:\in\*.*", the folder dialog starts at "D:\in".
                If T_TIFFCorrectorSource.Text.Length > 0 Then
                    tempPath = Path.GetDirectoryName(T_TIFFCorrectorSource.Text)
                Else
                    tempPath = ""
                End If
                g_fbdTIFFCorrectSelectSourceDir.SelectedPath = tempPath
                Try
                    If g_fbdTIFFCorrectSelectSourceDir.ShowDialog() = DialogResult.OK Then
                        ' Selecting "D:\in" stores "D:\in\*.*".
                        T_TIFFCorrectorSource.Text = Path.Combine(g_fbdTIFFCorrectSelectSourceDir.SelectedPath, "*.*")
                    End If
                Catch ex As Exception
                    tempPath = ""
                End Try
            End If
            ' g_nActiveCorrectTIFFResult is left unchanged here, so the view routines stay usable
            ' after a new source is chosen.
            g_nActiveQualifierResult = 0
            g_nActiveCorrectorResult = 0
            T_QualifierStatus.Text = ""
            T_QualifierStatus.BackColor = Color.White
            T_QualifierStatus.ForeColor = Color.Black
        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try
        Return
    End Sub

    Private Sub DestTIFFCorrectPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DestTIFFCorrectPath.Click
        Dim tempPath = ""

        Try
            ' Single-file mode uses the shared save dialog. Folder mode stores the bare folder
            ' path, which the run reads as a folder because it has no extension. A folder name
            ' containing a dot, such as "out.v2", is parsed as a file name.
            If (B_TIFFCorrectSingleFile.Checked = True) Then
                g_sfdTIFFCorrectSelectDest.Title = "Select Destination File or Directory"
                g_sfdTIFFCorrectSelectDest.Filter = "TIF Files|*.*|JPG Files|*.*|All Files|*.*"
                Try
                    tempPath = Path.GetDirectoryName(T_TIFFCorrectorDest.Text)
                    g_sfdTIFFCorrectSelectDest.InitialDirectory = tempPath
                    tempPath = Path.GetFileName(T_TIFFCorrectorDest.Text)
                    g_sfdTIFFCorrectSelectDest.FileName = tempPath
                Catch ex As Exception
                    tempPath = ""
                End Try
                If g_sfdTIFFCorrectSelectDest.ShowDialog() = DialogResult.OK Then
                    T_TIFFCorrectorDest.Text = g_sfdTIFFCorrectSelectDest.FileName
                End If
            Else
                g_fbdTIFFCorrectSelectDestDir.Description = "Select Destination File Directory"
                g_fbdTIFFCorrectSelectDestDir.RootFolder = Environment.SpecialFolder.MyComputer
                Try
                    ' GetDirectoryName of a folder path gives its parent, so "E:\out" opens the
                    ' dialog at "E:\".
                    tempPath = Path.GetDirectoryName(T_TIFFCorrectorDest.Text)
                Catch ex As Exception
                    tempPath = ""
                End Try
                g_fbdTIFFCorrectSelectDestDir.SelectedPath = tempPath
                Try
                    If g_fbdTIFFCorrectSelectDestDir.ShowDialog() = DialogResult.OK Then
                        T_TIFFCorrectorDest.Text = g_fbdTIFFCorrectSelectDestDir.SelectedPath
                    End If
                Catch ex As Exception
                    tempPath = ""
                End Try
            End If
            ' All result flags are cleared, including g_nActiveCorrectTIFFResult, so neither view
            ' routine does anything until another run completes.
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
        Return
    End Sub

    ''' <summary>
    ''' Opens the current source file in an external viewer. It returns silently unless a run has
    ''' set g_nActiveCorrectTIFFResult.
    ''' </summary>
    Private Sub CorrectTIFFViewSource()
        Dim szCmd As String
        Dim szStatus As String
        If (g_nActiveCorrectTIFFResult = 0) Then
            Return
        End If
        If (T_TIFFCorrectorSource.Text.Length <= 0) Then
            MessageBox.Show("A source image file has not been selected.", "View Correct TIFF Image Source")
            Return
        End If

        Dim szSourceFn = ""
        Dim szSourceExt = ""

        szSourceFn = Path.GetFileNameWithoutExtension(T_TIFFCorrectorSource.Text)
        szSourceExt = Path.GetExtension(T_TIFFCorrectorSource.Text)

        ' "D:\in\*.*" is rejected here by its "*" name. "D:\in\a.*" passes this test but falls to
        ' the "not selected" message below because of its ".*" extension.
        If ((szSourceFn = "*") Or (szSourceFn = ".*")) Then
            szStatus = String.Format("There is no single file specified as the source. Please reenter and try again.")
            MessageBox.Show(szStatus, "View Correct TIFF Source", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        szSourceExt = Path.GetExtension(T_TIFFCorrectorSource.Text)
        If ((szSourceExt.Length > 0) And (szSourceExt <> ".*")) Then
            ' Shell starts the program without waiting for it and throws if it cannot be started,
            ' which triggers the MSPaint fallback. Both commands are written to x9qobj's log
            ' first.
            szCmd = "rundll32.exe C:\WINDOWS\System32\shimgvw.dll,ImageView_Fullscreen " & T_TIFFCorrectorSource.Text
            szStatus = "Now calling the TIFF file viewer using the following options" & vbCrLf
            x9qobj.LogMessage(szStatus)
            x9qobj.LogMessage(szCmd)
            Try
                Shell(szCmd, AppWinStyle.NormalFocus, False)
            Catch ex As Exception
                szCmd = """MSPAINT.EXE"" """ & T_TIFFCorrectorSource.Text & """"
                szStatus = "Now calling MSPaint using the following options" & vbCrLf
                x9qobj.LogMessage(szStatus)
                x9qobj.LogMessage(szCmd)
                Try
                    Shell(szCmd, AppWinStyle.NormalFocus, False)
                Catch ex2 As Exception
                    MessageBox.Show("There was a problem viewing the source image file.", "View Correct TIFF Image Source")
                End Try
            End Try
        Else
            MessageBox.Show("A source image file has not been selected.", "View Correct TIFF Image Source")
            Return
        End If

    End Sub
    ''' <summary>
    ''' Resolves the output path with the same rules as the run, so a folder destination points at
    ''' the file the run would have written there.
    ''' </summary>
    Private Sub CorrectTIFFViewDestination()
        Dim szCmd As String
        Dim szStatus As String
        Dim nLen As Integer

        Dim szDestPath = ""
        Dim szDestDrive = ""
        Dim szDestFn = ""
        Dim szDestExt = ""
        Dim szDestFile = ""
        Dim szSourceFn = ""

        If (g_nActiveCorrectTIFFResult = 0) Then
            Return
        End If
        If (T_TIFFCorrectorDest.Text.Length <= 0) Then
            MessageBox.Show("A destination image file has not been selected.", "View Correct TIFF Image Destination")
            Return
        End If

        ' Only the source's name and file name are needed, to decide on the output name when the
        ' destination is a folder.
        szSourceFn = Path.GetFileNameWithoutExtension(T_TIFFCorrectorSource.Text)
        Dim szSourceExt As String = Path.GetExtension(T_TIFFCorrectorSource.Text)
        szDestDrive = Path.GetPathRoot(T_TIFFCorrectorDest.Text)
        szDestPath = Path.GetDirectoryName(T_TIFFCorrectorDest.Text)
        szDestFn = Path.GetFileNameWithoutExtension(T_TIFFCorrectorDest.Text)
        szDestExt = Path.GetExtension(T_TIFFCorrectorDest.Text)
        If (szDestPath = "") Then
            szDestPath = szDestDrive
        End If
        ' A destination with no extension is treated as a folder, the same as in the run.
        If ((szDestExt.Length = 0) AndAlso (szDestFn.Length > 0)) Then
            szDestPath = szDestPath & szDestFn & "\"
            szDestFn = ""
        End If
        nLen = szDestPath.Length
        If (szDestPath.Chars(nLen - 1) <> Path.DirectorySeparatorChar) Then
            szDestPath = szDestPath & System.IO.Path.DirectorySeparatorChar
        End If

        ' When the destination is a folder or wildcard, the output name comes from the source. For
        ' example, destination "E:\out" with source "D:\in\a.tif" gives "E:\out\a.tif". A wildcard
        ' source has no single output, so it is refused.
        If ((szDestExt = "") Or (szDestExt = ".*") Or (szDestFn = "*")) Then
            If ((szSourceFn = "*") Or (szSourceFn = ".*")) Then
                szStatus = String.Format("There is no single file specified as the destination. Please reenter and try again.")
                MessageBox.Show(szStatus, "View Correct TIFF Destination", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            szDestFile = szDestPath & Path.GetFileName(T_TIFFCorrectorSource.Text)
        Else
            szDestFile = T_TIFFCorrectorDest.Text
        End If
        ' The output is checked for existence, so a failed or skipped run gives a message instead
        ' of an empty viewer window.
        If (File.Exists(szDestFile) = False) Then
            szStatus = String.Format("The destination file does not exist. Please reenter and try again.")
            MessageBox.Show(szStatus, "View Correct TIFF Destination", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If (szDestFile.Length > 0) Then
            szCmd = "rundll32.exe C:\WINDOWS\System32\shimgvw.dll,ImageView_Fullscreen " & szDestFile
            szStatus = "Now calling the TIFF file viewer using the following options" & vbCrLf
            x9qobj.LogMessage(szStatus)
            x9qobj.LogMessage(szCmd)
            ' If the viewer cannot be started, MSPaint is tried on the same file. Only if both
            ' fail is a message shown.
            Try
                Shell(szCmd, AppWinStyle.NormalFocus, False)
            Catch ex As Exception
                szCmd = """MSPAINT.EXE"" """ & szDestFile & """"
                szStatus = "Now calling MSPaint using the following options" & vbCrLf
                x9qobj.LogMessage(szStatus)
                x9qobj.LogMessage(szCmd)
                Try
                    Shell(szCmd, AppWinStyle.NormalFocus, False)
                Catch ex2 As Exception
                    MessageBox.Show("There was a problem viewing the destination image file.", "View Correct TIFF Image Destination")
                End Try
            End Try
        Else
            MessageBox.Show("A destination image file has not been selected.", "View Correct TIFF Image Destination")
            Return
        End If

    End Sub
End Class
