' Copies saved settings, held as strings in FIO, to one of two places: F_LoadSettingsToGUI fills
' the form's controls, the VBG globals and the engine object x9qobj, and F_LoadSettingsToCLM fills
' the CLM fields without touching any control. In both methods a flag is on only when its stored
' string is exactly "Yes". Two TextChanged handlers then keep x9qobj's repair threshold and
' maximum image size in step with their text boxes, using 6 and 140000 when the text is not a
' valid Int32. Filling those two boxes from settings can raise the handlers, so x9qobj must be
' usable before the GUI loader runs.
Imports MelsaRia.X9Lib
Imports MelsaRia.General
Imports MelsaRia.PasswordHasher
Imports MelsaRia.Tools
Imports ibex20
Imports x9utils
Imports System.Windows.Forms.VisualStyles

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Public Function F_LoadSettingsToGUI() As Boolean
        Dim nCount As Integer = 0

        g_strInputFilenames = FIO.s_InputFilenames
        ' The list is cleared before it is refilled so that a second load does not duplicate the
        ' recent filenames.
        T_Filename.Items.Clear()

        ' Indexes 0 to 4 are read, so the array needs at least five non-Nothing entries. Empty
        ' entries are skipped: {"a.x9","","b.x9","",""} adds two items.
        For nCount = 0 To 4
            If (g_strInputFilenames(nCount).Length > 0) Then
                T_Filename.Items.Add(g_strInputFilenames(nCount))
            End If
        Next
        ' The current filename is set after the list is filled and is shown even when it is not
        ' one of the listed entries.
        T_Filename.Text = FIO.s_FileName
        T_CorrectorDest.Text = FIO.s_DestinationFile
        T_CorrectMicrDest.Text = FIO.s_DestinationCorrectMicrFile
        VBG.g_ReportFile = FIO.s_ReportFile
        VBG.g_PickFile = FIO.s_PickFile
        VBG.g_AnalysisFile = FIO.s_AnalysisFile
        VBG.g_ax9workingDir = FIO.s_WorkingDirectory
        VBG.g_ax9resultsDir = FIO.s_ResultsDirectory
        T_SourceConvertToUCD.Text = FIO.s_SourceConvertToUCD
        T_DestinationConvertToUCD.Text = FIO.s_DestinationConvertToUCD
        T_QualifierStatus.Text = FIO.s_ReturnCodeData
        ' The status box starts empty, with a white background and black text, so a fresh load
        ' shows no colour from an earlier result.
        T_QualifierStatus.Text = ""
        T_QualifierStatus.BackColor = Color.White
        T_QualifierStatus.ForeColor = Color.Black

        ' All five active-result values are zeroed together, so nothing from a previous run
        ' carries into the new settings.
        g_nActiveCorrectorResult = 0
        g_nActiveQualifierResult = 0
        g_nActiveCorrectTIFFResult = 0
        g_nActiveConversionResult = 0
        g_nActiveAnalysisResult = 0
        T_SourceRec61Version.Text = FIO.s_SourceRec61Version
        T_DestRec61Version.Text = FIO.s_DestRec61Version
        T_SourceRec68Version.Text = FIO.s_SourceRec68Version
        T_DestRec68Version.Text = FIO.s_DestRec68Version

        C_Encoding.Text = FIO.s_Encoding
        C_ByteOrder.Text = FIO.s_ByteOrder
        C_TIFFByteOrder.Text = FIO.s_TIFFByteOrder
        T_MaxImageSize.Text = FIO.s_RepairMaxImageSize
        T_RepairThresh.Text = FIO.s_RepairThreshold

        ' The match is exact and case-sensitive. "intel", "INTEL" or an empty string all select
        ' Unspecified. All three buttons are set explicitly, so exactly one is checked however the
        ' buttons are grouped.
        If (FIO.s_OpTypeByteOrder = "Intel") Then
            FBO_Unspecified.Checked = False
            FBO_Intel.Checked = True
            FBO_Motorola.Checked = False
        ElseIf (FIO.s_OpTypeByteOrder = "Motorola") Then
            FBO_Unspecified.Checked = False
            FBO_Intel.Checked = False
            FBO_Motorola.Checked = True
        Else
            FBO_Unspecified.Checked = True
            FBO_Intel.Checked = False
            FBO_Motorola.Checked = False
        End If

        ' The same three-way rule applies to the encoding: only "ASCII" or "EBCDIC" spelled
        ' exactly picks a button, and anything else falls to Unspecified.
        If (FIO.s_OpTypeEncoding = "ASCII") Then
            FCT_Unspecified.Checked = False
            FCT_ASCII.Checked = True
            FCT_EBCDIC.Checked = False
        ElseIf (FIO.s_OpTypeEncoding = "EBCDIC") Then
            FCT_Unspecified.Checked = False
            FCT_ASCII.Checked = False
            FCT_EBCDIC.Checked = True
        Else
            FCT_Unspecified.Checked = True
            FCT_ASCII.Checked = False
            FCT_EBCDIC.Checked = False
        End If
        ' The dimension, compression, darkness, confidence, skew, corner and spot limits are
        ' copied as raw text with no range or number check here.
        T_DimMinWidth.Text = FIO.s_DimMinWidth
        T_DimMaxWidth.Text = FIO.s_DimMaxWidth
        T_DimMinHeight.Text = FIO.s_DimMinHeight
        T_DimMaxHeight.Text = FIO.s_DimMaxHeight

        T_PCDimMinWidth.Text = FIO.s_PCDimMinWidth
        T_PCDimMaxWidth.Text = FIO.s_PCDimMaxWidth
        T_PCDimMinHeight.Text = FIO.s_PCDimMinHeight
        T_PCDimMaxHeight.Text = FIO.s_PCDimMaxHeight
        T_DimMaxHeightDelta.Text = FIO.s_DimMaxHeightDelta
        T_DimMaxWidthDelta.Text = FIO.s_DimMaxWidthDelta

        T_CompMinFrontSize.Text = FIO.s_CompMinFrontSize
        T_CompMaxFrontSize.Text = FIO.s_CompMaxFrontSize
        T_CompMinBackSize.Text = FIO.s_CompMinBackSize
        T_CompMaxBackSize.Text = FIO.s_CompMaxBackSize

        T_DarkMinFront.Text = FIO.s_DarkMinFront
        T_DarkMaxFront.Text = FIO.s_DarkMaxFront
        T_DarkMinBack.Text = FIO.s_DarkMinBack
        T_DarkMaxBack.Text = FIO.s_DarkMaxBack

        T_ConfMinAuxOnUs.Text = FIO.s_ConfMinAuxOnUs
        T_ConfMinRoute.Text = FIO.s_ConfMinRoute
        T_ConfMinOnUs.Text = FIO.s_ConfMinOnUs
        T_ConfMinAmount.Text = FIO.s_ConfMinAmount
        T_MinMicrConfidence.Text = FIO.s_MinMicrConfidence
        T_MinRCCThreshold.Text = FIO.s_MinRCCThreshold
        T_FrontSkew.Text = FIO.s_FrontSkew
        T_BackSkew.Text = FIO.s_BackSkew

        T_FTCUpperLeft.Text = FIO.s_FTCUpperLeft
        T_FTCLowerLeft.Text = FIO.s_FTCLowerLeft
        T_FTCUpperRight.Text = FIO.s_FTCUpperRight
        T_FTCLowerRight.Text = FIO.s_FTCLowerRight
        T_BTCUpperLeft.Text = FIO.s_BTCUpperLeft
        T_BTCLowerLeft.Text = FIO.s_BTCLowerLeft
        T_BTCUpperRight.Text = FIO.s_BTCUpperRight
        T_BTCLowerRight.Text = FIO.s_BTCLowerRight

        T_SpotFrontWidth.Text = FIO.s_FrontSpotWidth
        T_SpotFrontHeight.Text = FIO.s_FrontSpotHeight
        T_SpotFrontDensity.Text = FIO.s_FrontSpotDensity
        T_SpotBackWidth.Text = FIO.s_BackSpotWidth
        T_SpotBackHeight.Text = FIO.s_BackSpotHeight
        T_SpotBackDensity.Text = FIO.s_BackSpotDensity

        ' Viewer paths go only to VBG globals; no control shows them.
        VBG.g_strX9Viewer = FIO.s_X9Viewer
        VBG.g_strXMLViewer = FIO.s_XMLViewer
        VBG.g_strTextViewer = FIO.s_txtViewer

        ' Each flag below follows one rule: exactly "Yes" checks the box, while "yes", "Y", "True"
        ' or an empty string leave it unchecked.
        If (FIO.s_DepositSlipAsPCSize = "Yes") Then
            B_DepositSlipAsPCSize.Checked = True
        Else
            B_DepositSlipAsPCSize.Checked = False
        End If

        If (FIO.s_TestAllItems = "Yes") Then
            B_TestAllItems.Checked = True
        Else
            B_TestAllItems.Checked = False
        End If

        If (FIO.s_TestMicrUpsideDown = "Yes") Then
            B_TestMicrUpsideDown.Checked = True
        Else
            B_TestMicrUpsideDown.Checked = False
        End If


        If (FIO.s_OpValidEOFB = "Yes") Then
            B_OpValidEOFB.Checked = True
        Else
            B_OpValidEOFB.Checked = False
        End If

        If (FIO.s_OpCompG4 = "Yes") Then
            B_OpCompG4.Checked = True
        Else
            B_OpCompG4.Checked = False
        End If

        If (FIO.s_OpCompSize = "Yes") Then
            B_OpCompSize.Checked = True
        Else
            B_OpCompSize.Checked = False
        End If

        If (FIO.s_OpDimensions = "Yes") Then
            B_OpDimensions.Checked = True

        Else
            B_OpDimensions.Checked = False

        End If

        If (FIO.s_OpDecompression = "Yes") Then
            B_OpDecompression.Checked = True
        Else
            B_OpDecompression.Checked = False
        End If

        If (FIO.s_OpDarkness = "Yes") Then
            B_OpImageDarkness.Checked = True
        Else
            B_OpImageDarkness.Checked = False
        End If


        If (FIO.s_OpSpotNoise = "Yes") Then
            B_OpSpotNoise.Checked = True
        Else
            B_OpSpotNoise.Checked = False
        End If

        If (FIO.s_OpImageSkew = "Yes") Then
            B_OpImageSkew.Checked = True
        Else
            B_OpImageSkew.Checked = False
        End If

        If (FIO.s_OpCorners = "Yes") Then
            B_OpCorners.Checked = True
        Else
            B_OpCorners.Checked = False
        End If

        If (FIO.s_OpMICRMismatch = "Yes") Then
            B_OpMICRMismatch.Checked = True
        Else
            B_OpMICRMismatch.Checked = False
        End If

        If (FIO.s_OpIRDMicrMismatch = "Yes") Then
            B_OpIRDMicrMismatch.Checked = True
        Else
            B_OpIRDMicrMismatch.Checked = False
        End If

        If (FIO.s_OpResolution = "Yes") Then
            B_OpResolution.Checked = True
        Else
            B_OpResolution.Checked = False
        End If

        If (FIO.s_OpBW = "Yes") Then
            B_OpBW.Checked = True
        Else
            B_OpBW.Checked = False
        End If

        If (FIO.s_OpMissingImage = "Yes") Then
            B_OpMissingImage.Checked = True
        Else
            B_OpMissingImage.Checked = False
        End If

        If (FIO.s_OpNotTIFF = "Yes") Then
            B_OpNotTIFF.Checked = True
        Else
            B_OpNotTIFF.Checked = False
        End If

        If (FIO.s_OpWrongDataType = "Yes") Then
            B_OpWrongDataType.Checked = True
        Else
            B_OpWrongDataType.Checked = False
        End If

        If (FIO.s_OpDataMismatch = "Yes") Then
            B_OpDataMismatch.Checked = True
        Else
            B_OpDataMismatch.Checked = False
        End If

        If (FIO.s_OpOrientation = "Yes") Then
            B_OpOrientation.Checked = True
        Else
            B_OpOrientation.Checked = False
        End If

        If (FIO.s_OpMultipleStrips = "Yes") Then
            B_OpMultipleStrips.Checked = True
        Else
            B_OpMultipleStrips.Checked = False
        End If


        If (FIO.s_OpX937Format = "Yes") Then
            B_OpX937Format.Checked = True
        Else
            B_OpX937Format.Checked = False
        End If

        If (FIO.s_OpRes200dpi = "Yes") Then
            B_OpRes200dpi.Checked = True
        Else
            B_OpRes200dpi.Checked = False
        End If

        If (FIO.s_OpFillOrder = "Yes") Then
            B_OpFillOrder.Checked = True
        Else
            B_OpFillOrder.Checked = False
        End If


        If (FIO.s_OpPhotoInterp = "Yes") Then
            B_OpPhotoInterp.Checked = True
        Else
            B_OpPhotoInterp.Checked = False
        End If

        If (FIO.s_OpEndianDir = "Yes") Then
            B_OpEndianDir.Checked = True
        Else
            B_OpEndianDir.Checked = False
        End If

        If (FIO.s_OpMissingTags = "Yes") Then
            B_OpMissingTags.Checked = True
        Else
            B_OpMissingTags.Checked = False
        End If


        If (FIO.s_OPTIFFOptions = "Yes") Then
            B_OPTIFFOptions.Checked = True
        Else
            B_OPTIFFOptions.Checked = False
        End If

        If (FIO.s_OpSubFile = "Yes") Then
            B_OpSubFile.Checked = True
        Else
            B_OpSubFile.Checked = False
        End If

        If (FIO.s_OpPrivateTags = "Yes") Then
            B_OpPrivateTags.Checked = True
        Else
            B_OpPrivateTags.Checked = False
        End If

        If (FIO.s_OpPrintReady = "Yes") Then
            B_OpPrintReady.Checked = True
        Else
            B_OpPrintReady.Checked = False
        End If
        If (FIO.s_OpBalance = "Yes") Then
            B_OpBalance.Checked = True
        Else
            B_OpBalance.Checked = False
        End If
        If (FIO.s_OpType = "Yes") Then
            B_OpType.Checked = True
        Else
            B_OpType.Checked = False
        End If
        If (FIO.s_OpBadChars = "Yes") Then
            B_OpBadChars.Checked = True
        Else
            B_OpBadChars.Checked = False
        End If

        ' The open-analysis option uses the same exact "Yes" test, although its stored name
        ' carries the check box prefix.
        If (FIO.s_CB_OpenAnalysis = "Yes") Then
            CB_OpenAnalysis.Checked = True
        Else
            CB_OpenAnalysis.Checked = False
        End If

        ' The TIFF corrector paths and the analyzer ICL format are copied as raw text.
        T_TIFFCorrectorSource.Text = FIO.s_T_TIFFCorrectorSource
        T_TIFFCorrectorDest.Text = FIO.s_T_TIFFCorrectorDest

        C_AnalyzerICLFormat.Text = FIO.s_C_AnalyzerICLFormat

        If (FIO.s_ConvertImages = "Yes") Then
            B_ConvertImages.Checked = True
        Else
            B_ConvertImages.Checked = False
        End If

        If (FIO.s_RepairImages = "Yes") Then
            B_RepairImages.Checked = True
        Else
            B_RepairImages.Checked = False
        End If

        If (FIO.s_TIFFCorrectSingleFile = "Yes") Then
            B_TIFFCorrectSingleFile.Checked = True
        Else
            B_TIFFCorrectSingleFile.Checked = False
        End If

        If (FIO.s_TIFFCorrectRepairImages = "Yes") Then
            B_TIFFCorrectRepairImages.Checked = True
        Else
            B_TIFFCorrectRepairImages.Checked = False
        End If

        Call nInitObjectRec61and68Settings()

        ' An empty or non-numeric box, or a value outside Int32 range such as "3000000000", falls
        ' back to the default. Negative numbers are accepted as typed.
        Try
            x9qobj.RepairThreshold = Convert.ToInt32(T_RepairThresh.Text)
        Catch ex As FormatException
            x9qobj.RepairThreshold = 6
        Catch ex As OverflowException
            x9qobj.RepairThreshold = 6
        End Try

        ' The same fallback rule as the threshold applies, with 140000 as the default.
        Try
            x9qobj.MaxImageSize = Convert.ToInt32(T_MaxImageSize.Text)
        Catch ex As FormatException
            x9qobj.MaxImageSize = 140000
        Catch ex As OverflowException
            x9qobj.MaxImageSize = 140000
        End Try

        ' The engine paths come from the globals and boxes set earlier in this method, so this
        ' block must stay after them. AuxillaryFile is forced to "", unlike the CLM loader, which
        ' copies the stored auxiliary filename.
        x9qobj.WorkingDirectory = VBG.g_ax9workingDir
        x9qobj.DestinationFile = T_CorrectorDest.Text
        x9qobj.PickFile = VBG.g_PickFile
        x9qobj.AnalysisFile = VBG.g_AnalysisFile
        x9qobj.ReportFile = VBG.g_ReportFile
        x9qobj.AuxillaryFile = ""

        ' There is no failing path that returns False.
        Return True

    End Function

    ''' <summary>
    ''' Copies the same FIO store into CLM fields, leaving controls and x9qobj untouched. Every text
    ''' value stays a string, including the numeric repair settings, which are not parsed or
    ''' defaulted here. Each flag becomes True only for an exact "Yes". Only a subset is carried
    ''' over: the dimension, darkness and similar limits, the viewers, and flags such as
    ''' MissingImage, NotTIFF, Orientation and X937Format are not copied by this method. It always
    ''' returns True.
    ''' </summary>
    Public Function F_LoadSettingsToCLM() As Boolean

        CLM.cl_T_FileName = FIO.s_FileName
        CLM.cl_T_AuxFileName = FIO.s_AuxFileName
        ' The working directory from the settings becomes the CLM source directory.
        CLM.cl_T_SourceDir = FIO.s_WorkingDirectory
        CLM.cl_T_ResultsDir = FIO.s_ResultsDirectory
        CLM.cl_T_DestinationFileName = FIO.s_DestinationFile
        CLM.cl_T_SourceConvertToUCD = FIO.s_SourceConvertToUCD
        CLM.cl_T_DestinationConvertToUCD = FIO.s_DestinationConvertToUCD
        CLM.cl_T_ReportFileName = FIO.s_ReportFile
        CLM.cl_T_PickFileName = FIO.s_PickFile
        CLM.cl_T_AnalysisFileName = FIO.s_AnalysisFile
        ' The stored return-code data is kept here, whereas the GUI loader shows an empty status
        ' box.
        CLM.cl_T_ReturnCodeData = FIO.s_ReturnCodeData
        CLM.cl_T_SourceRec61Version = FIO.s_SourceRec61Version
        CLM.cl_T_DestRec61Version = FIO.s_DestRec61Version
        CLM.cl_T_SourceRec68Version = FIO.s_SourceRec68Version
        CLM.cl_T_DestRec68Version = FIO.s_DestRec68Version

        CLM.cl_C_Encoding = FIO.s_Encoding
        CLM.cl_C_ByteOrder = FIO.s_ByteOrder
        CLM.cl_C_TIFFByteOrder = FIO.s_TIFFByteOrder
        ' The byte-order and encoding choices are copied as raw text here, rather than being
        ' mapped onto three buttons as in the GUI loader.
        CLM.cl_C_OpTypeByteOrder = FIO.s_OpTypeByteOrder
        CLM.cl_C_OpTypeEncoding = FIO.s_OpTypeEncoding
        ' These values are not converted to Int32, so no 6 or 140000 default is applied on this
        ' path.
        CLM.cl_T_RepairMaxImageSize = FIO.s_RepairMaxImageSize
        CLM.cl_T_RepairThreshold = FIO.s_RepairThreshold


        ' The same exact "Yes" rule as the GUI loader applies to every flag that follows.
        If (FIO.s_DepositSlipAsPCSize = "Yes") Then
            CLM.cl_B_DepositSlipAsPCSize = True
        Else
            CLM.cl_B_DepositSlipAsPCSize = False
        End If

        If (FIO.s_TestAllItems = "Yes") Then
            CLM.cl_B_TestAllItems = True
        Else
            CLM.cl_B_TestAllItems = False
        End If

        If (FIO.s_TestMicrUpsideDown = "Yes") Then
            CLM.cl_B_TestMicrUpsideDown = True
        Else
            CLM.cl_B_TestMicrUpsideDown = False
        End If

        If (FIO.s_OpValidEOFB = "Yes") Then
            CLM.cl_B_OpValidEOFB = True
        Else
            CLM.cl_B_OpValidEOFB = False
        End If

        If (FIO.s_OpCompG4 = "Yes") Then
            CLM.cl_B_OpCompG4 = True
        Else
            CLM.cl_B_OpCompG4 = False
        End If

        If (FIO.s_OpCompSize = "Yes") Then
            CLM.cl_B_OpCompSize = True
        Else
            CLM.cl_B_OpCompSize = False
        End If

        If (FIO.s_OpDimensions = "Yes") Then
            CLM.cl_B_OpDimensions = True
        Else
            CLM.cl_B_OpDimensions = False
        End If

        If (FIO.s_OpDecompression = "Yes") Then
            CLM.cl_B_OpDecompression = True
        Else
            CLM.cl_B_OpDecompression = False
        End If

        If (FIO.s_OpDarkness = "Yes") Then
            CLM.cl_B_OpDarkness = True
        Else
            CLM.cl_B_OpDarkness = False
        End If

        If (FIO.s_OpSpotNoise = "Yes") Then
            CLM.cl_B_OpSpotNoise = True
        Else
            CLM.cl_B_OpSpotNoise = False
        End If

        If (FIO.s_OpImageSkew = "Yes") Then
            CLM.cl_B_OpImageSkew = True
        Else
            CLM.cl_B_OpImageSkew = False
        End If

        If (FIO.s_OpCorners = "Yes") Then
            CLM.cl_B_OpCorners = True
        Else
            CLM.cl_B_OpCorners = False
        End If

        If (FIO.s_OpMICRMismatch = "Yes") Then
            CLM.cl_B_OpMICRMismatch = True
        Else
            CLM.cl_B_OpMICRMismatch = False
        End If

        If (FIO.s_OpIRDMicrMismatch = "Yes") Then
            CLM.cl_B_OpIRDMicrMismatch = True
        Else
            CLM.cl_B_OpIRDMicrMismatch = False
        End If

        If (FIO.s_OpResolution = "Yes") Then
            CLM.cl_B_OpResolution = True
        Else
            CLM.cl_B_OpResolution = False
        End If

        If (FIO.s_OpBW = "Yes") Then
            CLM.cl_B_OpBW = True
        Else
            CLM.cl_B_OpBW = False
        End If

        If (FIO.s_OpRes200dpi = "Yes") Then
            CLM.cl_B_OpRes200dpi = True
        Else
            CLM.cl_B_OpRes200dpi = False
        End If

        If (FIO.s_OpFillOrder = "Yes") Then
            CLM.cl_B_OpFillOrder = True
        Else
            CLM.cl_B_OpFillOrder = False
        End If


        If (FIO.s_OpPhotoInterp = "Yes") Then
            CLM.cl_B_OpPhotoInterp = True
        Else
            CLM.cl_B_OpPhotoInterp = False
        End If

        If (FIO.s_OpEndianDir = "Yes") Then
            CLM.cl_B_OpEndianDir = True
        Else
            CLM.cl_B_OpEndianDir = False
        End If


        If (FIO.s_OpMissingTags = "Yes") Then
            CLM.cl_B_OpMissingTags = True
        Else
            CLM.cl_B_OpMissingTags = False
        End If


        If (FIO.s_OPTIFFOptions = "Yes") Then
            CLM.cl_B_OPTIFFOptions = True
        Else
            CLM.cl_B_OPTIFFOptions = False
        End If

        If (FIO.s_OpSubFile = "Yes") Then
            CLM.cl_B_OpSubFile = True
        Else
            CLM.cl_B_OpSubFile = False
        End If

        If (FIO.s_OpPrivateTags = "Yes") Then
            CLM.cl_B_OpPrivateTags = True
        Else
            CLM.cl_B_OpPrivateTags = False
        End If

        If (FIO.s_OpPrintReady = "Yes") Then
            CLM.cl_B_OpPrintReady = True
        Else
            CLM.cl_B_OpPrintReady = False
        End If
        If (FIO.s_OpBalance = "Yes") Then
            CLM.cl_B_OpBalance = True
        Else
            CLM.cl_B_OpBalance = False
        End If
        If (FIO.s_OpType = "Yes") Then
            CLM.cl_B_OpType = True
        Else
            CLM.cl_B_OpType = False
        End If
        If (FIO.s_OpBadChars = "Yes") Then
            CLM.cl_B_OpBadChars = True
        Else
            CLM.cl_B_OpBadChars = False
        End If

        If (FIO.s_CB_OpenAnalysis = "Yes") Then
            CLM.cl_CB_OpenAnalysis = True
        Else
            CLM.cl_CB_OpenAnalysis = False
        End If

        ' The TIFF corrector paths and the ICL format are copied unchanged.
        CLM.cl_T_TIFFCorrectorSource = FIO.s_T_TIFFCorrectorSource
        CLM.cl_T_TIFFCorrectorDest = FIO.s_T_TIFFCorrectorDest
        CLM.cl_C_AnalyzerICLFormat = FIO.s_C_AnalyzerICLFormat

        If (FIO.s_ConvertImages = "Yes") Then
            CLM.cl_B_ConvertImages = True
        Else
            CLM.cl_B_ConvertImages = False
        End If

        If (FIO.s_RepairImages = "Yes") Then
            CLM.cl_B_RepairImages = True
        Else
            CLM.cl_B_RepairImages = False
        End If

        If (FIO.s_TIFFCorrectSingleFile = "Yes") Then
            CLM.cl_B_TIFFCorrectSingleFile = True
        Else
            CLM.cl_B_TIFFCorrectSingleFile = False
        End If

        If (FIO.s_TIFFCorrectRepairImages = "Yes") Then
            CLM.cl_B_TIFFCorrectRepairImages = True
        Else
            CLM.cl_B_TIFFCorrectRepairImages = False
        End If

        ' Only this method reads the non-ABA-to-credit flag; the GUI loader does not set anything
        ' from it.
        If (FIO.s_ConvertNonABAtoCredit = "Yes") Then
            CLM.cl_B_ConvertNonABAtoCredit = True
        Else
            CLM.cl_B_ConvertNonABAtoCredit = False
        End If
        ' Like the GUI loader, this method has no failing return.
        Return True
    End Function

    ''' <summary>
    ''' Each edit is pushed to the engine immediately. While the box is empty or holds a partial
    ''' entry such as "-", the engine runs with 6 until a valid number is typed. A digit string
    ''' beyond Int32 range also gives 6.
    ''' </summary>
    Private Sub T_RepairThresh_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles T_RepairThresh.TextChanged
        Dim repairthresh As String

        ' The box is read at event time, so the value reflects the text after this edit.
        repairthresh = T_RepairThresh.Text
        Dim nrepairthresh As Integer

        Try
            ' Convert.ToInt32 parses with integer rules: " 12 " gives 12 and "+7" gives 7, but
            ' "12.5" and "1,000" raise FormatException.
            nrepairthresh = Convert.ToInt32(repairthresh)
        Catch ex As FormatException
            nrepairthresh = 6
        Catch ex As OverflowException
            nrepairthresh = 6
        End Try

        ' This runs on every keystroke, so typing "12" first sets 1 and then 12.
        x9qobj.RepairThreshold = nrepairthresh

    End Sub

    ''' <summary>
    ''' This mirrors the threshold handler. Empty or non-numeric text gives 140000, and out-of-range
    ''' digits also give 140000.
    ''' </summary>
    Private Sub T_MaxImageSize_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles T_MaxImageSize.TextChanged

        Dim repairMaxImageSize As String

        ' The box is read at event time, the same way as in the threshold handler.
        repairMaxImageSize = T_MaxImageSize.Text
        Dim nrepairMaxImageSize As Integer

        Try
            ' Thousands separators are rejected, so typing "150,000" gives a FormatException and
            ' the engine receives 140000, not 150000.
            nrepairMaxImageSize = Convert.ToInt32(repairMaxImageSize)
        Catch ex As FormatException
            nrepairMaxImageSize = 140000
        Catch ex As OverflowException
            nrepairMaxImageSize = 140000
        End Try

        ' No range check is applied, so 0 or a negative number typed here reaches the engine
        ' unchanged.
        x9qobj.MaxImageSize = nrepairMaxImageSize

    End Sub

End Class
