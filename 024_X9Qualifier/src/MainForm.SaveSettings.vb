' Keeps the form's settings and the X9Lib qualifier object in step with the controls. Four
' text-change handlers and nInitObjectRec61and68Settings turn the record 61 and record 68 version
' boxes into integers for x9qobj, and any text that will not parse becomes version 1.
' F_SaveGUISettings is a one-way snapshot: it copies every path, threshold and option control into
' string fields of FIO and reads nothing back. The tab draw handler only paints the tab captions
' of MainX9QTab.
Imports MelsaRia.X9Lib

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form


#Region "Variables"

    'GUI Input Filenames

#End Region ' Variables


#Region "Tab Draw Item"

    ''' <summary>
    ''' Paints a tab caption in black at 6 pixels from the tab's left edge, centred vertically by
    ''' measuring the text in the control's own font. Nothing else is drawn here, so the tab
    ''' background and selection look come from whatever the control paints before raising the
    ''' event.
    ''' </summary>
    Private Sub MainX9QTab_DrawItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles MainX9QTab.DrawItem
        Dim tabControl As TabControl = DirectCast(sender, TabControl)
        Dim G As Graphics = e.Graphics
        Dim Text As String = tabControl.TabPages(e.Index).Text
        Dim sizeText As SizeF = G.MeasureString(Text, tabControl.Font)
        Dim LeftFloat As Integer = e.Bounds.Left + 6
        ' The centring offset is fractional and is rounded when stored as Integer. For a tab with
        ' Top 2 and Height 20 and a caption 13 high, the offset is 3.5 and 5.5 rounds to even,
        ' giving a top of 6.
        Dim TopFloat As Integer = e.Bounds.Top + (e.Bounds.Height - sizeText.Height) / 2
        G.DrawString(Text, tabControl.Font, Brushes.Black, LeftFloat, TopFloat)
    End Sub
#End Region

#Region "Rec Version Number"
    ''' <summary>
    ''' Runs on every keystroke, so x9qobj always holds the version for the text as it stands,
    ''' including partly typed values.
    ''' </summary>
    Private Sub T_SourceRec61Version_TextChanged(sender As Object, e As EventArgs) Handles T_SourceRec61Version.TextChanged
        Dim strText As String

        Dim intVal As Integer
        strText = T_SourceRec61Version.Text
        Try
            ' A number outside the Int32 range raises OverflowException, which also falls
            ' back to version 1.
            intVal = Convert.ToInt32(strText)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            intVal = 1
        End Try
        x9qobj.VersionSourceRecord61 = intVal
    End Sub

    ''' <summary>
    ''' Same parse-or-1 rule as the source record 61 handler, but for the destination record 61
    ''' version.
    ''' </summary>
    Private Sub T_DestRec61Version_TextChanged(sender As Object, e As EventArgs) Handles T_DestRec61Version.TextChanged
        Dim strText As String

        Dim intVal As Integer
        strText = T_DestRec61Version.Text
        Try
            intVal = Convert.ToInt32(strText)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            intVal = 1
        End Try
        x9qobj.VersionDestRecord61 = intVal
    End Sub

    ''' <summary>
    ''' Source record 68 version, with the same fallback to 1 when the text is empty, non-numeric or
    ''' out of Int32 range.
    ''' </summary>
    Private Sub T_SourceRec68Version_TextChanged(sender As Object, e As EventArgs) Handles T_SourceRec68Version.TextChanged
        Dim strText As String

        Dim intVal As Integer
        strText = T_SourceRec68Version.Text
        Try
            intVal = Convert.ToInt32(strText)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            intVal = 1
        End Try
        x9qobj.VersionSourceRecord68 = intVal
    End Sub

    ''' <summary>
    ''' Destination record 68 version, with the same fallback to 1 as the other three handlers.
    ''' </summary>
    Private Sub T_DestRec68Version_TextChanged(sender As Object, e As EventArgs) Handles T_DestRec68Version.TextChanged
        Dim strText As String

        Dim intVal As Integer
        strText = T_DestRec68Version.Text
        Try
            intVal = Convert.ToInt32(strText)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            intVal = 1
        End Try
        x9qobj.VersionDestRecord68 = intVal
    End Sub
#End Region

#Region "Save GUI Settings"

    ''' <summary>
    ''' Reads the controls directly at call time, so the values saved are whatever is on screen at
    ''' that moment. Text fields are stored unvalidated, and the check boxes and radio groups become
    ''' fixed words rather than booleans.
    ''' </summary>
    Public Sub F_SaveGUISettings()
        'Save GUI Settings in the FIO Data Object
        ' GUI Input Objects
        FIO.s_FileName = T_Filename.Text

        'Get Input File Names
        FIO.s_InputFilenames = g_strInputFilenames


        FIO.s_DestinationFile = T_CorrectorDest.Text
        FIO.s_DestinationCorrectMicrFile = T_CorrectMicrDest.Text

        ' The auxiliary file name is cleared on every save and is never taken from the form.
        FIO.s_AuxFileName = ""

        FIO.s_WorkingDirectory = VBG.g_ax9workingDir

        FIO.s_SourceConvertToUCD = T_SourceConvertToUCD.Text
        FIO.s_DestinationConvertToUCD = T_DestinationConvertToUCD.Text

        Dim strTempResultsPath As String
        Try
            ' If the file name cannot be parsed as a path and GetDirectoryName throws, the
            ' directory is treated as empty. The empty value is then compared below.
            strTempResultsPath = System.IO.Path.GetDirectoryName(T_Filename.Text)
        Catch ex As Exception
            strTempResultsPath = ""
        End Try

        ' The results directory is recorded only when it differs from the folder of the input
        ' file. For example, "C:\data\in.x9" with results in "C:\data" stores "". VB string
        ' comparison treats Nothing as "", so a path with no directory part matches an empty
        ' results directory.
        If strTempResultsPath <> VBG.g_ax9resultsDir Then
            FIO.s_ResultsDirectory = VBG.g_ax9resultsDir
        Else
            FIO.s_ResultsDirectory = ""
        End If

        ' The report, pick and analysis file names come from the VBG globals and not from controls
        ' on this form.
        FIO.s_ReportFile = VBG.g_ReportFile
        FIO.s_PickFile = VBG.g_PickFile
        FIO.s_AnalysisFile = VBG.g_AnalysisFile

        FIO.s_ReturnCodeData = T_QualifierStatus.Text

        'Get Variables from gui Objects
        FIO.s_SourceRec61Version = T_SourceRec61Version.Text
        FIO.s_DestRec61Version = T_DestRec61Version.Text

        FIO.s_SourceRec68Version = T_SourceRec68Version.Text
        FIO.s_DestRec68Version = T_DestRec68Version.Text

        FIO.s_Encoding = C_Encoding.Text
        FIO.s_ByteOrder = C_ByteOrder.Text

        FIO.s_TIFFByteOrder = C_TIFFByteOrder.Text

        FIO.s_RepairMaxImageSize = T_MaxImageSize.Text
        FIO.s_RepairThreshold = T_RepairThresh.Text

        ' Intel takes precedence if both buttons are somehow checked. With neither checked, the
        ' value saved is "Unspecified".
        If FBO_Intel.Checked = True Then
            FIO.s_OpTypeByteOrder = "Intel"
        ElseIf FBO_Motorola.Checked = True Then
            FIO.s_OpTypeByteOrder = "Motorola"
        Else
            FIO.s_OpTypeByteOrder = "Unspecified"
        End If

        ' The encoding radio pair follows the same rule: ASCII wins over EBCDIC, and "Unspecified"
        ' is saved when neither is chosen.
        If FCT_ASCII.Checked = True Then
            FIO.s_OpTypeEncoding = "ASCII"
        ElseIf FCT_EBCDIC.Checked = True Then
            FIO.s_OpTypeEncoding = "EBCDIC"
        Else
            FIO.s_OpTypeEncoding = "Unspecified"
        End If

        ' The image dimension limits and the PC dimension limits are separate sets of four fields.
        ' Both are stored as entered, without a min/max order check.
        FIO.s_DimMinWidth = T_DimMinWidth.Text
        FIO.s_DimMaxWidth = T_DimMaxWidth.Text
        FIO.s_DimMinHeight = T_DimMinHeight.Text
        FIO.s_DimMaxHeight = T_DimMaxHeight.Text

        FIO.s_PCDimMinWidth = T_PCDimMinWidth.Text
        FIO.s_PCDimMaxWidth = T_PCDimMaxWidth.Text
        FIO.s_PCDimMinHeight = T_PCDimMinHeight.Text
        FIO.s_PCDimMaxHeight = T_PCDimMaxHeight.Text

        ' The threshold block from here to the corner fields is copied verbatim. Any numeric
        ' checking must happen wherever these FIO strings are later read.
        FIO.s_DimMaxHeightDelta = T_DimMaxHeightDelta.Text
        FIO.s_DimMaxWidthDelta = T_DimMaxWidthDelta.Text
        FIO.s_CompMinFrontSize = T_CompMinFrontSize.Text
        FIO.s_CompMaxFrontSize = T_CompMaxFrontSize.Text
        FIO.s_CompMinBackSize = T_CompMinBackSize.Text
        FIO.s_CompMaxBackSize = T_CompMaxBackSize.Text
        FIO.s_DarkMinFront = T_DarkMinFront.Text
        FIO.s_DarkMaxFront = T_DarkMaxFront.Text
        FIO.s_DarkMinBack = T_DarkMinBack.Text
        FIO.s_DarkMaxBack = T_DarkMaxBack.Text
        FIO.s_ConfMinAuxOnUs = T_ConfMinAuxOnUs.Text
        FIO.s_ConfMinRoute = T_ConfMinRoute.Text
        FIO.s_ConfMinOnUs = T_ConfMinOnUs.Text
        FIO.s_ConfMinAmount = T_ConfMinAmount.Text
        FIO.s_MinMicrConfidence = T_MinMicrConfidence.Text
        FIO.s_MinRCCThreshold = T_MinRCCThreshold.Text
        FIO.s_FrontSkew = T_FrontSkew.Text
        FIO.s_BackSkew = T_BackSkew.Text
        FIO.s_FTCUpperLeft = T_FTCUpperLeft.Text
        FIO.s_FTCLowerLeft = T_FTCLowerLeft.Text
        FIO.s_FTCUpperRight = T_FTCUpperRight.Text
        FIO.s_FTCLowerRight = T_FTCLowerRight.Text
        FIO.s_BTCUpperLeft = T_BTCUpperLeft.Text
        FIO.s_BTCLowerLeft = T_BTCLowerLeft.Text
        FIO.s_BTCUpperRight = T_BTCUpperRight.Text
        FIO.s_BTCLowerRight = T_BTCLowerRight.Text

        FIO.s_FrontSpotWidth = T_SpotFrontWidth.Text
        FIO.s_FrontSpotHeight = T_SpotFrontHeight.Text
        FIO.s_FrontSpotDensity = T_SpotFrontDensity.Text

        FIO.s_BackSpotWidth = T_SpotBackWidth.Text
        FIO.s_BackSpotHeight = T_SpotBackHeight.Text
        FIO.s_BackSpotDensity = T_SpotBackDensity.Text

        ' From here on each check box maps to "Yes" when checked and "No" otherwise. A third state
        ' never appears in FIO.
        If B_ConvertImages.Checked = True Then
            FIO.s_ConvertImages = "Yes"
        Else
            FIO.s_ConvertImages = "No"
        End If

        If B_RepairImages.Checked = True Then
            FIO.s_RepairImages = "Yes"
        Else
            FIO.s_RepairImages = "No"
        End If

        If B_TIFFCorrectSingleFile.Checked = True Then
            FIO.s_TIFFCorrectSingleFile = "Yes"
        Else
            FIO.s_TIFFCorrectSingleFile = "No"
        End If

        If B_TIFFCorrectRepairImages.Checked = True Then
            FIO.s_TIFFCorrectRepairImages = "Yes"
        Else
            FIO.s_TIFFCorrectRepairImages = "No"
        End If

        If B_OpValidEOFB.Checked = True Then
            FIO.s_OpValidEOFB = "Yes"
        Else
            FIO.s_OpValidEOFB = "No"
        End If

        If B_DepositSlipAsPCSize.Checked = True Then
            FIO.s_DepositSlipAsPCSize = "Yes"
        Else
            FIO.s_DepositSlipAsPCSize = "No"
        End If

        If B_TestAllItems.Checked = True Then
            FIO.s_TestAllItems = "Yes"
        Else
            FIO.s_TestAllItems = "No"
        End If

        If B_TestMicrUpsideDown.Checked = True Then
            FIO.s_TestMicrUpsideDown = "Yes"
        Else
            FIO.s_TestMicrUpsideDown = "No"
        End If

        If B_OpCompG4.Checked = True Then
            FIO.s_OpCompG4 = "Yes"
        Else
            FIO.s_OpCompG4 = "No"
        End If


        If B_OpCompSize.Checked = True Then
            FIO.s_OpCompSize = "Yes"
        Else
            FIO.s_OpCompSize = "No"
        End If

        If B_OpDimensions.Checked = True Then
            FIO.s_OpDimensions = "Yes"
        Else
            FIO.s_OpDimensions = "No"
        End If

        If B_OpDecompression.Checked = True Then
            FIO.s_OpDecompression = "Yes"
        Else
            FIO.s_OpDecompression = "No"
        End If

        ' The FIO field name differs from the check box name here: B_OpImageDarkness feeds
        ' s_OpDarkness.
        If B_OpImageDarkness.Checked = True Then
            FIO.s_OpDarkness = "Yes"
        Else
            FIO.s_OpDarkness = "No"
        End If

        If B_OpSpotNoise.Checked = True Then
            FIO.s_OpSpotNoise = "Yes"
        Else
            FIO.s_OpSpotNoise = "No"
        End If

        If B_OpImageSkew.Checked = True Then
            FIO.s_OpImageSkew = "Yes"
        Else
            FIO.s_OpImageSkew = "No"
        End If

        If B_OpCorners.Checked = True Then
            FIO.s_OpCorners = "Yes"
        Else
            FIO.s_OpCorners = "No"
        End If

        If B_OpMICRMismatch.Checked = True Then
            FIO.s_OpMICRMismatch = "Yes"
        Else
            FIO.s_OpMICRMismatch = "No"
        End If

        If B_OpIRDMicrMismatch.Checked = True Then
            FIO.s_OpIRDMicrMismatch = "Yes"
        Else
            FIO.s_OpIRDMicrMismatch = "No"
        End If

        If B_OpResolution.Checked = True Then
            FIO.s_OpResolution = "Yes"
        Else
            FIO.s_OpResolution = "No"
        End If

        If B_OpBW.Checked = True Then
            FIO.s_OpBW = "Yes"
        Else
            FIO.s_OpBW = "No"
        End If

        If B_OpMissingImage.Checked = True Then
            FIO.s_OpMissingImage = "Yes"
        Else
            FIO.s_OpMissingImage = "No"
        End If

        If B_OpNotTIFF.Checked = True Then
            FIO.s_OpNotTIFF = "Yes"
        Else
            FIO.s_OpNotTIFF = "No"
        End If

        If B_OpWrongDataType.Checked = True Then
            FIO.s_OpWrongDataType = "Yes"
        Else
            FIO.s_OpWrongDataType = "No"
        End If

        If B_OpDataMismatch.Checked = True Then
            FIO.s_OpDataMismatch = "Yes"
        Else
            FIO.s_OpDataMismatch = "No"
        End If

        If B_OpOrientation.Checked = True Then
            FIO.s_OpOrientation = "Yes"
        Else
            FIO.s_OpOrientation = "No"
        End If

        If B_OpMultipleStrips.Checked = True Then
            FIO.s_OpMultipleStrips = "Yes"
        Else
            FIO.s_OpMultipleStrips = "No"
        End If

        If B_OpX937Format.Checked = True Then
            FIO.s_OpX937Format = "Yes"
        Else
            FIO.s_OpX937Format = "No"
        End If

        If B_OpRes200dpi.Checked = True Then
            FIO.s_OpRes200dpi = "Yes"
        Else
            FIO.s_OpRes200dpi = "No"
        End If

        If B_OpFillOrder.Checked = True Then
            FIO.s_OpFillOrder = "Yes"
        Else
            FIO.s_OpFillOrder = "No"
        End If

        If B_OpPhotoInterp.Checked = True Then
            FIO.s_OpPhotoInterp = "Yes"
        Else
            FIO.s_OpPhotoInterp = "No"
        End If

        If B_OpEndianDir.Checked = True Then
            FIO.s_OpEndianDir = "Yes"
        Else
            FIO.s_OpEndianDir = "No"
        End If

        If B_OpMissingTags.Checked = True Then
            FIO.s_OpMissingTags = "Yes"
        Else
            FIO.s_OpMissingTags = "No"
        End If

        If B_OPTIFFOptions.Checked = True Then
            FIO.s_OPTIFFOptions = "Yes"
        Else
            FIO.s_OPTIFFOptions = "No"
        End If

        If B_OpSubFile.Checked = True Then
            FIO.s_OpSubFile = "Yes"
        Else
            FIO.s_OpSubFile = "No"
        End If
        If B_OpPrivateTags.Checked = True Then
            FIO.s_OpPrivateTags = "Yes"
        Else
            FIO.s_OpPrivateTags = "No"
        End If
        If B_OpPrintReady.Checked = True Then
            FIO.s_OpPrintReady = "Yes"
        Else
            FIO.s_OpPrintReady = "No"
        End If

        If B_OpBalance.Checked = True Then
            FIO.s_OpBalance = "Yes"
        Else
            FIO.s_OpBalance = "No"
        End If

        If B_OpType.Checked = True Then
            FIO.s_OpType = "Yes"
        Else
            FIO.s_OpType = "No"
        End If

        If B_OpBadChars.Checked = True Then
            FIO.s_OpBadChars = "Yes"
        Else
            FIO.s_OpBadChars = "No"
        End If

        ' Holds the check box that decides whether to open the analysis output; it is stored with
        ' the same "Yes"/"No" words as the tests above.
        If CB_OpenAnalysis.Checked = True Then
            FIO.s_CB_OpenAnalysis = "Yes"
        Else
            FIO.s_CB_OpenAnalysis = "No"
        End If


        ' The corrector paths and analyzer format keep their control names as FIO field names,
        ' unlike the rest of the fields.
        FIO.s_T_TIFFCorrectorSource = T_TIFFCorrectorSource.Text
        FIO.s_T_TIFFCorrectorDest = T_TIFFCorrectorDest.Text
        FIO.s_C_AnalyzerICLFormat = C_AnalyzerICLFormat.Text


        ' Viewer program paths come from VBG globals and are saved alongside the form settings.
        FIO.s_X9Viewer = VBG.g_strX9Viewer
        FIO.s_XMLViewer = VBG.g_strXMLViewer
        FIO.s_txtViewer = VBG.g_strTextViewer

    End Sub

#End Region

#Region "Initialize X9Lib Object Record 61 and 68 Version"

    ''' <summary>
    ''' Sets all four record versions in one pass, without waiting for a TextChanged event. The
    ''' rules match the per-box handlers: an empty, non-numeric or out-of-range box gives 1.
    ''' </summary>
    Private Sub nInitObjectRec61and68Settings()

        Try
            ' Integer.Parse throws FormatException on an empty box, which the filter turns into
            ' version 1. Other exception types are not caught and pass to the caller.
            x9qobj.VersionSourceRecord61 = Integer.Parse(T_SourceRec61Version.Text)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            x9qobj.VersionSourceRecord61 = 1
        End Try

        Try
            x9qobj.VersionDestRecord61 = Integer.Parse(T_DestRec61Version.Text)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            x9qobj.VersionDestRecord61 = 1
        End Try

        Try
            ' The parsed integer is cast to X9Record68Format without checking that it is a defined
            ' member. Typing 7 therefore passes 7 on even if the enum names no such value.
            x9qobj.VersionSourceRecord68 = CType(Integer.Parse(T_SourceRec68Version.Text), X9Record68Format)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            ' The fallback is the enum value whose underlying number is 1, which matches the plain
            ' 1 used by the text-change handlers.
            x9qobj.VersionSourceRecord68 = CType(1, X9Record68Format)
        End Try

        Try
            ' Destination record 68 uses the same cast and fallback as the source record 68
            ' version.
            x9qobj.VersionDestRecord68 = CType(Integer.Parse(T_DestRec68Version.Text), X9Record68Format)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            x9qobj.VersionDestRecord68 = CType(1, X9Record68Format)
        End Try

    End Sub


#End Region

End Class
