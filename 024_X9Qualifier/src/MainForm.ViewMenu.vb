' Handlers for the main form's View menu start external programs on files left by earlier qualify,
' correct and convert runs: an image viewer, a text viewer, an X9 viewer and an XML/PDF viewer.
' Most handlers first check shared global state, such as the license flag, the last qualifier and
' corrector result codes, the non-conforming count, the pick file and the working and results
' directories. When a check fails they show a message box and return. Paths come from the selected
' source in T_Filename or from the destination text boxes, are wrapped in Chr(34) quotes, logged
' through x9qobj.LogMessage and passed to Shell, whose failure shows a message instead of
' propagating. The log, summary and analysis views may set the global results directory, and the
' log and analysis views may also set the working directory, so they change what later views open.
Imports Ax9LibNet.X9Globals
Imports x9Core.Globals
Imports x9Core.Core
Imports x9Core.Dstu
Imports x9Core.Shared
Imports x9Core.FileLib
Imports x9Core.Strings


Imports System.IO

Imports MelsaRia.X9Lib

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Menus"
    ''' <summary>
    ''' Takes the destination path from the text box of the active tab, or on the test tab from the
    ''' active inner tab, then picks a viewer by the destination's extension. A tab name that
    ''' matches none of the branches leaves strDestFile empty, which leads to the "not selected"
    ''' message unless the TIFF-correction case below applies.
    ''' </summary>
    Private Sub MenuViewDest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuViewDest.Click
        Dim strCommand As String
        Dim strDestFile As String = ""

        Try


            If MainX9QTab.SelectedTab.Name = "UCDTab" Then
                strDestFile = T_DestinationConvertToUCD.Text
            ElseIf MainX9QTab.SelectedTab.Name = "TIFFTab" Then
                strDestFile = T_TIFFCorrectorDest.Text
            ElseIf MainX9QTab.SelectedTab.Name = "TIFFTab" Then
                strDestFile = T_TIFFCorrectorDest.Text
            ElseIf MainX9QTab.SelectedTab.Name = "TestTab" Then
                If TabControl1.SelectedTab.Name = "TabCorrectMICR" Then
                    strDestFile = T_CorrectMicrDest.Text

                Else
                    strDestFile = T_CorrectorDest.Text
                End If

            End If

            ' Any positive TIFF-correction result sends control to CorrectTIFFViewDestination
            ' before the extension check. The destination chosen above is then ignored, and no
            ' "not selected" message appears even when it is empty. Zero or negative values fall
            ' through to the normal path.
            If g_nActiveCorrectTIFFResult > 0 Then
                CorrectTIFFViewDestination()
                Exit Sub
            End If

            If strDestFile.Length > 0 Then

                ' Path.GetExtension keeps the leading dot, so "C:\out\batch.NSF" gives ".NSF" and
                ' matches the NSF branch, while "batch.Nsf" matches no branch and goes to the X9
                ' viewer.
                Dim strExtension As String = Path.GetExtension(strDestFile)
                ' ".tif" matches in any case. The other comparisons are case-sensitive, so only
                ' the spellings listed match; any other spelling falls through to the X9 viewer branch.
                If strExtension.ToLowerInvariant() = ".tif" Then
                    ' The image is shown through rundll32 and the Windows picture viewer. If Shell
                    ' throws, MSPaint is tried next with the file path quoted, and the user is
                    ' told of a problem only when that second launch also throws.
                    strCommand = "rundll32.exe C:\WINDOWS\System32\shimgvw.dll,ImageView_Fullscreen " & strDestFile
                    Dim strTitle As String = "Now calling the TIFF Viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strTitle) : x9qobj.LogMessage(strCommand)
                    Try
                        Shell(strCommand, AppWinStyle.NormalFocus)
                    Catch ex1 As Exception
                        strCommand = Chr(34) & "MSPAINT.EXE" & Chr(34) & " " & Chr(34) & strDestFile & Chr(34)
                        strTitle = "Now calling MSPaint using the following options" & vbCrLf
                        x9qobj.LogMessage(strTitle) : x9qobj.LogMessage(strCommand)
                        Try
                            Shell(strCommand, AppWinStyle.NormalFocus)
                        Catch ex2 As Exception
                            MessageBox.Show("There was a problem viewing the source TIFF file.", "View TIFF Destination")
                        End Try
                    End Try

                ElseIf strExtension = ".nsf" Or strExtension = ".NSF" Then
                    ' NSF and CSV destinations open in the configured text viewer. Both the
                    ' program path and the file path are wrapped in double quotes so that paths
                    ' containing spaces reach the viewer as single arguments.
                    strCommand = Chr(34) & VBG.g_strTextViewer & Chr(34) & " " & Chr(34) & strDestFile & Chr(34)
                    Dim strTitle As String = "Now calling the NSF viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strTitle) : x9qobj.LogMessage(strCommand)
                    Try
                        Shell(strCommand, AppWinStyle.NormalFocus)
                    Catch ex1 As Exception
                        MessageBox.Show("There was a problem accessing the source NSF file with the text viewer application.", "View NSF Destination")
                    End Try


                ElseIf strExtension = ".CSV" Or strExtension = ".csv" Then
                    strCommand = Chr(34) & VBG.g_strTextViewer & Chr(34) & " " & Chr(34) & strDestFile & Chr(34)
                    Dim strTitle As String = "Now calling the CSV viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strTitle) : x9qobj.LogMessage(strCommand)
                    Try
                        Shell(strCommand, AppWinStyle.NormalFocus)
                    Catch ex1 As Exception
                        MessageBox.Show("There was a problem accessing the source CSV file with the text viewer application.", "View CSV Destination")
                    End Try

                Else
                    ' Any other extension, including none at all, is treated as an X9.37 file and
                    ' handed to the X9 viewer, with "-V 937" placed before the quoted file path.
                    strCommand = Chr(34) & VBG.g_strX9Viewer & Chr(34) & " -V 937 " & Chr(34) & strDestFile & Chr(34)
                    Dim strTitle As String = "Now calling the X9 Viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strTitle) : x9qobj.LogMessage(strCommand)
                    Try
                        Shell(strCommand, AppWinStyle.NormalFocus)
                    Catch ex As Exception
                        MessageBox.Show("The X9 Viewer application was not available.", "View X9.37 Destination")
                    End Try

                End If
            Else
                MessageBox.Show("A destination file has not been selected.", "View X9.37 Destination")

            End If
        Catch ex As Exception
            ' Exceptions not caught around a Shell call end here as a generic error box, for
            ' example reading Name from a tab control that has no selected tab.
            MessageBox.Show("Error. " & ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Opens the file of items deleted by the last Correct File run in the X9 viewer. Four checks
    ''' run in order: a destination is set, the corrector result is nonzero, the deleted-item result
    ''' is nonzero, and the deleted-item filename is set. The first check that fails shows its
    ''' message and returns. Unlike the other X9 launches, no "-V 937" option is passed and the
    ''' command is not logged.
    ''' </summary>
    Private Sub MenuViewDestDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim strCommand As String

        Try
            If T_CorrectorDest.Text.Length = 0 Then
                MessageBox.Show("A destination file has not been selected.", "View X9.37 Destination")
                Exit Sub
            End If

            If g_nActiveCorrectorResult = 0 Then
                MessageBox.Show("The Correct File operation is not current or has not been run.", "View X9.37 Deleted Items")
                Exit Sub
            End If

            If g_nCorrectorDeletedItemResult = 0 Then
                MessageBox.Show("There were no deleted items during the last Correct File operation.", "View X9.37 Deleted Items")
                Exit Sub
            End If

            If g_strCorrectorDeletedItemFilename.Length = 0 Then
                MessageBox.Show("There is no destination filename that holds the deleted items.", "View X9.37 Deleted Items")
                Exit Sub
            End If

            strCommand = Chr(34) & VBG.g_strX9Viewer & Chr(34) & " " & Chr(34) & g_strCorrectorDeletedItemFilename & Chr(34)
            Try
                Shell(strCommand, AppWinStyle.NormalFocus)
            Catch ex As Exception
                MessageBox.Show("The X9 Viewer application was not available.", "View X9.37 Deleted Items")
            End Try

        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Shows the free-version notice only when the license flag is 0. Every caller in this file
    ''' checks the same flag itself and returns right after the call, so the message box is the
    ''' whole effect.
    ''' </summary>
    Private Sub DemoOnlyMessage(ByVal BoxTitle As String)

        If g_nActiveLicenseFlag = 0 Then
            MessageBox.Show("The X9 Qualifier Free Version does not support this operation. Please contact sales@vendor.example to activate all of X9 Qualifier.", BoxTitle)
        End If

    End Sub

    ''' <summary>
    ''' Opens the last qualifier run's output in the X9 viewer. When the non-conforming count is
    ''' above zero, the pick file is passed with "-P" ahead of the file to view. A zero count is not
    ''' an error: after an informational message the viewer still opens the file without "-P".
    ''' </summary>
    Private Sub MenuViewSuspects_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuViewSuspects.Click
        Dim strCommand As String
        Dim strShow As String
        Dim strSource As String = ""
        Dim sExtension As String = ""
        Dim sRenamedSource As String = ""

        Try
            ' The extension is read before any check so the branch below can use it. An empty
            ' filename leaves it as "".
            If T_Filename.Text.Length > 0 Then
                sExtension = System.IO.Path.GetExtension(T_Filename.Text)
            End If

            If g_nActiveLicenseFlag = 0 Then
                DemoOnlyMessage("View Non-Conforming Items")
                Exit Sub
            End If

            If g_nActiveQualifierResult = 0 Then
                MessageBox.Show("There are no recent suspect items available for viewing.", "View Non-Conforming Items")
                Exit Sub
            End If

            If g_nLastNonConformingCount = 0 Then
                MessageBox.Show("There were no suspect items found - proceeding to the viewer.", "View Non-Conforming Items")
            Else
                ' A nonzero count needs a pick file, because its path is placed after "-P" in the
                ' command line.
                If VBG.g_PickFile.Length = 0 Then
                    MessageBox.Show("A suspect file is not available for viewing.", "View Non-Conforming Items")
                    Exit Sub
                End If
            End If

            ' Builds the path of a "<source name>.937" file, either in the global working
            ' directory or in an Images folder beside the source. For example, source
            ' "D:\in\day1.csv" with no working directory gives "D:\in\Images\day1.csv.937"; the
            ' original extension is kept and ".937" is appended.
            If VBG.g_ax9workingDir.Length = 0 Then
                sRenamedSource = System.IO.Path.GetDirectoryName(T_Filename.Text) & "\Images\" & System.IO.Path.GetFileName(T_Filename.Text) & ".937"
            Else
                sRenamedSource = VBG.g_ax9workingDir & "\" & System.IO.Path.GetFileName(T_Filename.Text) & ".937"
            End If

            If T_Filename.Text.Length > 0 Then
                ' The comparisons are case-sensitive. NSF and CSV are accepted in upper and lower
                ' case, but ".tif" only in lower case, so "scan.TIF" takes the else branch. This
                ' branch always opens the .937 path, whether or not that file exists.
                If (sExtension = ".tif" Or sExtension = ".nsf" Or sExtension = ".NSF" Or sExtension = ".CSV" Or sExtension = ".csv") Then
                    If g_nLastNonConformingCount > 0 Then
                        strCommand = Chr(34) & VBG.g_strX9Viewer & Chr(34) & " -V 937 " & "-P " & Chr(34) & VBG.g_PickFile & Chr(34) & " " & Chr(34) & sRenamedSource & Chr(34)
                    Else
                        strCommand = Chr(34) & VBG.g_strX9Viewer & Chr(34) & " -V 937 " & Chr(34) & sRenamedSource & Chr(34)
                    End If

                    strShow = "Now calling the X9 Viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strShow) : x9qobj.LogMessage(strCommand)
                    Try
                        Shell(strCommand, AppWinStyle.NormalFocus)
                    Catch ex As Exception
                        MessageBox.Show("The X9 Viewer application was not able to view the created X9.37 file.", "View Non-Conforming Items")
                    End Try

                Else
                    ' For the remaining extensions the .937 file is used when it exists. Otherwise
                    ' the original source itself is opened, so a source without a .937 copy is
                    ' still shown.
                    If Not File.Exists(sRenamedSource) Then
                        ' source is a non-X9 file so open original source
                        sRenamedSource = T_Filename.Text
                    End If

                    If g_nLastNonConformingCount > 0 Then
                        strCommand = Chr(34) & VBG.g_strX9Viewer & Chr(34) & " -V 937 " & "-P " & Chr(34) & VBG.g_PickFile & Chr(34) & " " & Chr(34) & sRenamedSource & Chr(34)
                    Else
                        strCommand = Chr(34) & VBG.g_strX9Viewer & Chr(34) & " -V 937 " & Chr(34) & sRenamedSource & Chr(34)
                    End If

                    strShow = "Now calling the X9 Viewer using the following options" & vbCrLf
                    x9qobj.LogMessage(strShow) : x9qobj.LogMessage(strCommand)
                    Try
                        Shell(strCommand, AppWinStyle.NormalFocus)
                    Catch ex As Exception
                        MessageBox.Show("The X9 Viewer application was not available.", "View Non-Conforming Items")
                    End Try

                End If
            Else
                MessageBox.Show("A source file has not been selected.", "View Non-Conforming Items")

            End If

        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Copies X9QualifierReport.xsl from the application folder next to the report file, deleting
    ''' any existing copy first, and then opens the report in the XML viewer. The copy is done
    ''' before the launch. If the report path is empty, the destination is "" and File.Copy throws,
    ''' which shows the copy message and stops before the viewer starts.
    ''' </summary>
    Private Sub TempOld()
        Dim strCommand As String
        Dim sSourceXSL As String = ""
        Dim sDestinationXSL As String = ""
        Dim sSourceXML As String

        If g_nActiveLicenseFlag = 0 Then
            DemoOnlyMessage("View XML Report")
            Exit Sub
        End If

        ' Blocks only when both result codes are 0. A nonzero qualifier or corrector result alone
        ' is enough to continue.
        If g_nActiveQualifierResult = 0 And g_nActiveCorrectorResult = 0 Then
            MessageBox.Show("There is no recent report file to view.", "View XML Report")
            Exit Sub
        End If

        sSourceXML = VBG.g_ReportFile

        sSourceXSL = My.Computer.FileSystem.CombinePath(Application.StartupPath, "X9QualifierReport.xsl")
        If sSourceXML.Length > 0 Then
            sDestinationXSL = My.Computer.FileSystem.CombinePath(Path.GetDirectoryName(sSourceXML), "X9QualifierReport.xsl")
        Else
            sDestinationXSL = ""
        End If

        Me.Cursor = Cursors.WaitCursor
        Try
            If File.Exists(sDestinationXSL) Then
                File.Delete(sDestinationXSL)
            End If
            File.Copy(sSourceXSL, sDestinationXSL)
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show("There was a problem copying the XML format file.", "View XML Report")
            Exit Sub
        End Try
        Me.Cursor = Cursors.Default

        strCommand = Chr(34) & VBG.g_strXMLViewer & Chr(34) & " " & Chr(34) & sSourceXML & Chr(34)
        Try
            Shell(strCommand, AppWinStyle.NormalFocus)
        Catch ex As Exception
            MessageBox.Show("The XML/PDF viewer application was not available.", "View XML Report")
        End Try

    End Sub

    ''' <summary>
    ''' Works like TempOld, but the source is the "X9qxsl" file in the startup folder, and it is
    ''' passed through XMLPDF.copyWithEncryption to X9QualifierReport.xsl beside the report. The
    ''' launch is logged. Any exception from the copy, including one caused by an empty destination,
    ''' resets the cursor and stops before the viewer starts.
    ''' </summary>
    Private Sub MenuViewReportXML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuViewReportXML.Click
        Dim strCommand As String
        Dim strResult As String
        Dim sSourceXSL As String
        Dim sSourceXML As String
        Dim sDestinationXSL As String

        Try

            If g_nActiveLicenseFlag = 0 Then
                DemoOnlyMessage("View XML Report")
                Exit Sub
            End If

            If g_nActiveQualifierResult = 0 And g_nActiveCorrectorResult = 0 Then
                MessageBox.Show("There is no recent report file to view.", "View XML Report")
                Exit Sub
            End If

            sSourceXML = VBG.g_ReportFile

            ' The source name has no extension, while the destination is always named
            ' X9QualifierReport.xsl.
            sSourceXSL = My.Computer.FileSystem.CombinePath(Application.StartupPath, "X9qxsl")
            If sSourceXML.Length > 0 Then
                sDestinationXSL = My.Computer.FileSystem.CombinePath(Path.GetDirectoryName(sSourceXML), "X9QualifierReport.xsl")
            Else
                sDestinationXSL = ""
            End If

            Me.Cursor = Cursors.WaitCursor
            Try
                XMLPDF.copyWithEncryption(sSourceXSL, sDestinationXSL)

            Catch ex As Exception
                Me.Cursor = Cursors.Default
                MessageBox.Show("There was a problem copying the XML format file.", "View XML Report")
                Exit Sub
            End Try
            Me.Cursor = Cursors.Default

            strCommand = Chr(34) & VBG.g_strXMLViewer & Chr(34) & " " & Chr(34) & sSourceXML & Chr(34)
            strResult = "Now calling the XML viewer using the following options" & vbCrLf
            x9qobj.LogMessage(strResult) : x9qobj.LogMessage(strCommand)

            Try
                Shell(strCommand, AppWinStyle.NormalFocus)
            Catch ex As Exception
                MessageBox.Show("The XML/PDF viewer application was not available.", "View XML Report")
            End Try

        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Builds a PDF from the XML report and opens it. The "X9qfo" file is passed through
    ''' copyWithEncryption to a temporary "Tx9qfo" beside the report. XMLPDF then receives the
    ''' report and that template as inputs, and TranslateXMLtoPDF writes "&lt;report name&gt;.pdf"
    ''' in the report's folder. For example, report "D:\res\day1.xml" gives "D:\res\day1.pdf".
    ''' </summary>
    Private Sub MenuViewReportPDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuViewReportPDF.Click
        Dim strCommand As String
        Dim strResult As String
        Dim sSourceXSL As String
        Dim sSourceXML As String
        Dim sDestinationXSL As String
        Dim sDestinationPDF As String
        Dim sDestinationFilename As String

        Try

            If g_nActiveLicenseFlag = 0 Then
                DemoOnlyMessage("View PDF Report")
                Exit Sub
            End If

            If g_nActiveQualifierResult = 0 And g_nActiveCorrectorResult = 0 Then
                MessageBox.Show("There is no recent report file to view.", "View PDF Report")
                Exit Sub
            End If

            sSourceXML = VBG.g_ReportFile

            sSourceXSL = My.Computer.FileSystem.CombinePath(Application.StartupPath, "X9qfo")
            If sSourceXML.Length > 0 Then
                sDestinationXSL = My.Computer.FileSystem.CombinePath(Path.GetDirectoryName(sSourceXML), "Tx9qfo")
            Else
                sDestinationXSL = ""
            End If

            ' A failure here returns before the wait cursor is set, so the cursor needs no reset
            ' on this path.
            Try
                XMLPDF.copyWithEncryption(sSourceXSL, sDestinationXSL)

            Catch ex As Exception
                MessageBox.Show("There was a problem creating the PDF template file.", "View PDF Report")
                Exit Sub
            End Try

            sDestinationPDF = Path.GetDirectoryName(sSourceXML)
            ' GetFileNameWithoutExtension drops only the last extension, so "day1.x9.xml" becomes
            ' "day1.x9.pdf".
            sDestinationFilename = Path.GetFileNameWithoutExtension(sSourceXML) & ".pdf"
            sDestinationPDF = My.Computer.FileSystem.CombinePath(Path.GetDirectoryName(sSourceXML), sDestinationFilename)

            Me.Cursor = Cursors.WaitCursor
            Try
                ' Both input properties must be set before TranslateXMLtoPDF, which receives only
                ' the output path.
                XMLPDF.x_InputXMLFilename = sSourceXML
                XMLPDF.x_InputFormatFilename = sDestinationXSL
                XMLPDF.TranslateXMLtoPDF(sDestinationPDF)
            Catch ex As Exception
                Me.Cursor = Cursors.Default
                MessageBox.Show("There was a problem creating the PDF output file from the XML report.", "View PDF Report")
                Exit Sub
            End Try
            Me.Cursor = Cursors.Default

            ' The PDF opens in the program configured as the XML viewer, and the log text says
            ' "XML viewer" even though a PDF is passed.
            strCommand = Chr(34) & VBG.g_strXMLViewer & Chr(34) & " " & Chr(34) & sDestinationPDF & Chr(34)
            strResult = "Now calling the XML viewer using the following options" & vbCrLf
            x9qobj.LogMessage(strResult) : x9qobj.LogMessage(strCommand)

            Try
                Shell(strCommand, AppWinStyle.NormalFocus)
            Catch ex As Exception
                MessageBox.Show("The XML/PDF viewer application was not available.", "View PDF Report")
            End Try

            ' The temporary template is deleted after Shell returns or fails. It stays on disk
            ' when template creation or PDF translation fails, because those paths return early. A
            ' failed delete ends in the generic error box.
            File.Delete(sDestinationXSL)
        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Opens the pick list file in the text viewer after checking the license, the source
    ''' selection, a recent result, a nonzero non-conforming count and a pick file path, in that
    ''' order.
    ''' </summary>
    Private Sub MenuViewPickList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuViewPickList.Click
        Dim strCommand As String
        Dim strShow As String
        Dim strPickList As String

        Try

            If g_nActiveLicenseFlag = 0 Then
                DemoOnlyMessage("View Pick List")
                Exit Sub
            End If

            If T_Filename.Text.Length = 0 Then
                MessageBox.Show("A source file has not been selected.", "View Pick List")
                Exit Sub
            End If

            ' This condition differs from the other views. It passes when the qualifier result is
            ' nonzero or when the corrector result equals exactly 2. A corrector result of 1 with
            ' no qualifier result is rejected.
            If g_nActiveQualifierResult = 0 And g_nActiveCorrectorResult <> 2 Then
                MessageBox.Show("There is no pick list file to view.", "View Pick List")
                Exit Sub
            End If

            ' A zero count is treated as "no pick list", even if g_PickFile still holds a path
            ' from an earlier run.
            If g_nLastNonConformingCount = 0 Then
                MessageBox.Show("There is no pick list file to view.", "View Pick List")
                Exit Sub
            End If

            strPickList = VBG.g_PickFile
            If strPickList.Length = 0 Then
                MessageBox.Show("The pick list filename has not been initialized.", "View Pick List")
                Exit Sub
            End If

            strCommand = Chr(34) & VBG.g_strTextViewer & Chr(34) & " " & Chr(34) & strPickList & Chr(34)
            strShow = "Now calling the Pick List viewer using the following options" & vbCrLf
            x9qobj.LogMessage(strShow) : x9qobj.LogMessage(strCommand)
            Try
                Shell(strCommand, AppWinStyle.NormalFocus)
            Catch ex As Exception
                MessageBox.Show("The text viewer application was not available.", "View Pick List")
            End Try

        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens "&lt;source file name&gt;.log" in the text viewer, with the folder chosen from the
    ''' global directories as described below.
    ''' </summary>
    Private Sub MenuViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuViewLog.Click
        Dim strCommand As String
        Dim strFilename As String
        Dim strShow As String
        Dim strWorkingDir As String

        Try
            If g_nActiveLicenseFlag = 0 Then
                DemoOnlyMessage("View Log")
                Exit Sub
            End If

            If T_Filename.Text.Length = 0 Then
                MessageBox.Show("A source file has not been selected.", "View Log")
                Exit Sub
            End If

            If g_nActiveQualifierResult = 0 And g_nActiveCorrectorResult = 0 Then
                MessageBox.Show("There is no recent log file to view.", "View Log")
                Exit Sub
            End If

            ' The first call with no results directory reads from the working directory, or from
            ' Images beside the source, which is also stored as the working directory. It then
            ' sets the results directory to Results beside the source. For example, source
            ' "D:\in\a.x9" with neither directory set first opens "D:\in\Images\a.x9.log", and the
            ' next call opens "D:\in\Results\a.x9.log".
            If VBG.g_ax9resultsDir.Length = 0 Then
                If VBG.g_ax9workingDir.Length = 0 Then
                    strWorkingDir = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                    VBG.g_ax9workingDir = strWorkingDir

                Else
                    strWorkingDir = VBG.g_ax9workingDir

                End If
                VBG.g_ax9resultsDir = Path.GetDirectoryName(T_Filename.Text) & "\Results"
            Else
                strWorkingDir = VBG.g_ax9resultsDir
            End If


            strFilename = Path.GetFileName(T_Filename.Text)
            ' The full source filename, extension included, is kept before ".log" is appended.
            strFilename = strWorkingDir & "\" & strFilename & ".log"

            strCommand = Chr(34) & VBG.g_strTextViewer & Chr(34) & " " & Chr(34) & strFilename & Chr(34)
            strShow = "Now calling the text viewer using the following options" & vbCrLf
            x9qobj.LogMessage(strShow) : x9qobj.LogMessage(strCommand)
            Try
                Shell(strCommand, AppWinStyle.NormalFocus)
            Catch ex As Exception
                MessageBox.Show("The text viewer application was not available.", "View Log")
            End Try

        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Opens "&lt;source file name&gt;.sum" in the text viewer. The directory rules match the log
    ''' view, except that the Images fallback is not stored as the global working directory; only
    ''' the results directory is set.
    ''' </summary>
    Private Sub MenuViewSummary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuViewSummary.Click
        Dim strCommand As String
        Dim strFilename As String
        Dim strShow As String
        Dim strWorkingDir As String

        Try

            If g_nActiveLicenseFlag = 0 Then
                DemoOnlyMessage("View Summary")
                Exit Sub
            End If

            If T_Filename.Text.Length = 0 Then
                MessageBox.Show("A source file has not been selected.", "View Summary")
                Exit Sub
            End If

            If g_nActiveQualifierResult = 0 And g_nActiveCorrectorResult = 0 Then
                MessageBox.Show("There is no recent summary file to view.", "View Summary")
                Exit Sub
            End If

            If VBG.g_ax9resultsDir.Length = 0 Then
                If VBG.g_ax9workingDir.Length = 0 Then
                    strWorkingDir = Path.GetDirectoryName(T_Filename.Text) & "\Images"
                Else
                    strWorkingDir = VBG.g_ax9workingDir
                End If
                VBG.g_ax9resultsDir = Path.GetDirectoryName(T_Filename.Text) & "\Results"
            Else
                strWorkingDir = VBG.g_ax9resultsDir
            End If

            strFilename = Path.GetFileName(T_Filename.Text)
            strFilename = strWorkingDir & "\" & strFilename & ".sum"

            strCommand = Chr(34) & VBG.g_strTextViewer & Chr(34) & " " & Chr(34) & strFilename & Chr(34)
            strShow = "Now calling the text file viewer using the following options" & vbCrLf
            x9qobj.LogMessage(strShow) : x9qobj.LogMessage(strCommand)
            Try
                Shell(strCommand, AppWinStyle.NormalFocus)
            Catch ex As Exception
                MessageBox.Show("The text viewer application was not available.", "View Summary")
            End Try

        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Passes the selected source to ViewAnalysis. Exceptions from ViewAnalysis outside its Shell
    ''' call have no handler there and are reported here.
    ''' </summary>
    Private Sub MenuViewAnalysis_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuViewAnalysis.Click
        Try

            Call ViewAnalysis(T_Filename.Text)

        Catch ex As Exception
            MessageBox.Show("Error. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens "&lt;source file name&gt;.ana" in the text viewer. It follows the same directory rules
    ''' as the log view, including storing the Images fallback and setting the results directory for
    ''' later calls. The source path comes in as a parameter rather than from T_Filename.
    ''' </summary>
    Private Sub ViewAnalysis(ByVal strFile As String)
        Dim strCommand As String
        Dim strFilename As String
        Dim strShow As String
        Dim strWorkingDir As String

        If g_nActiveLicenseFlag = 0 Then
            DemoOnlyMessage("View Analysis")
            Exit Sub
        End If

        If strFile.Length = 0 Then
            MessageBox.Show("A source file has not been selected.", "View Analysis")
            Exit Sub
        End If

        If g_nActiveQualifierResult = 0 And g_nActiveCorrectorResult = 0 Then
            MessageBox.Show("There is no recent analysis file to view.", "View Analysis")
            Exit Sub
        End If

        ' After this block runs once, later log, summary and analysis views read from the results
        ' directory rather than the working directory.
        If VBG.g_ax9resultsDir.Length = 0 Then
            If VBG.g_ax9workingDir.Length = 0 Then
                strWorkingDir = Path.GetDirectoryName(strFile) & "\Images"
                VBG.g_ax9workingDir = strWorkingDir
            Else
                strWorkingDir = VBG.g_ax9workingDir

            End If
            VBG.g_ax9resultsDir = Path.GetDirectoryName(strFile) & "\Results"
        Else
            strWorkingDir = VBG.g_ax9resultsDir
        End If

        strFilename = Path.GetFileName(strFile)
        strFilename = strWorkingDir & "\" & strFilename & ".ana"

        strCommand = Chr(34) & VBG.g_strTextViewer & Chr(34) & " " & Chr(34) & strFilename & Chr(34)
        strShow = "Now calling the text file viewer using the following options" & vbCrLf
        x9qobj.LogMessage(strShow) : x9qobj.LogMessage(strCommand)
        Try
            Shell(strCommand, AppWinStyle.NormalFocus)
        Catch ex As Exception
            MessageBox.Show("The text viewer application was not available.", "View Analysis")
        End Try

    End Sub


#End Region

#Region " Designer "

#End Region


End Class
