' Runs a quality test of the selected X9.37 file when the QualifierGo button is pressed, then
' reports the outcome. The handler first checks the input, the licence flag and which options
' depend on each other. It then makes sure the working and results folders exist and parses every
' numeric threshold on the form, stopping at the first group that fails to parse. The parsed
' values, byte order, encoding and output file names are pushed into the shared x9qobj before the
' single library call, because that call reads them as its settings. The return code is then
' turned into a status-box colour and message boxes, and the handler updates the g_nActive* result
' flags and g_nLastNonConformingCount, copies the results files and may write a .sum summary next
' to the results.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports MelsaRia.X9Lib

Partial Public Class MainForm
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Locals that get a value here (skew 10, corner 1, spot 3 by 3 at density 500) keep it only
    ''' until their text boxes are parsed further down. A failed parse returns before any value
    ''' reaches x9qobj, so those values are never what the library receives.
    ''' </summary>
    Private Sub QualifierGo_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QualifierGo.Click
        Dim n_return_code As Integer
        Dim ftest As Integer = 0
        Dim test_opts As Integer = 0
        Dim ac_test As Integer = 0
        Dim n_nonconforming As Integer = 0
        Dim n_summary As Integer
        Dim s_report As String = ""
        Dim f_name As String
        Dim msg_name As String
        Dim s_err_msg As String
        Dim image_working As String
        Dim res_dir As String
        Dim image_name As String
        Dim n_encoding As Integer
        Dim dMinW As Double
        Dim dMaxW As Double
        Dim dMinH As Double
        Dim dMaxH As Double
        Dim dMinPCW As Double
        Dim dMaxPCW As Double
        Dim dMinPCH As Double
        Dim dMaxPCH As Double
        Dim dMaxHD As Double
        Dim dMaxWD As Double
        Dim nMinFSize As Integer
        Dim nMaxFSize As Integer
        Dim nMinBSize As Integer
        Dim nMaxBSize As Integer
        Dim dMinFDark As Double
        Dim dMaxFDark As Double
        Dim dMinBDark As Double
        Dim dMaxBDark As Double
        Dim nConfAuxOnUs As Double
        Dim nConfRoute As Double
        Dim nConfOnUs As Double
        Dim nConfAmount As Double
        Dim dRCCThreshold As Double
        Dim nMinRCC As Double
        Dim dFrontSkew As Double = 10
        Dim dBackSkew As Double = 10
        Dim dFTCUpperLeft As Double = 1
        Dim dFTCLowerLeft As Double = 1
        Dim dFTCUpperRight As Double = 1
        Dim dFTCLowerRight As Double = 1
        Dim dBTCUpperLeft As Double = 1
        Dim dBTCLowerLeft As Double = 1
        Dim dBTCUpperRight As Double = 1
        Dim dBTCLowerRight As Double = 1
        Dim nFSWidth As Integer = 3
        Dim nFSHeight As Integer = 3
        Dim nFSDensity As Integer = 500
        Dim nBSWidth As Integer = 3
        Dim nBSHeight As Integer = 3
        Dim nBSDensity As Integer = 500
        Dim tmp As String
        Dim sumfile As String
        Dim res_path As String

        ' With no input file there is nothing to test, so every g_nActive*Result flag is cleared,
        ' the status box is blanked to black on white and the active operation is set back to
        ' ACT_NONE before returning.
        If T_Filename.Text.Length = 0 Then
            MessageBox.Show("An input file has not been selected", "X9.37 QA Test")
            g_nActiveQualifierResult = 0
            g_nActiveCorrectorResult = 0
            g_nActiveCorrectTIFFResult = 0
            g_nActiveConversionResult = 0
            g_nActiveAnalysisResult = 0
            T_QualifierStatus.Text = ""
            T_QualifierStatus.BackColor = System.Drawing.Color.White
            T_QualifierStatus.ForeColor = System.Drawing.Color.Black
            g_nActiveOperation = ACT_NONE
            Return
        End If
        ' A positive return code from CheckForActivity cancels the run. No state has been changed
        ' yet at this point.
        n_return_code = CheckForActivity("X9.37 QA Test")
        If n_return_code > 0 Then
            Return
        End If
        ' The file goes into the recent list before the licence and option checks run, so it is
        ' recorded even when one of those checks cancels the run.
        addToRecentFileList(T_Filename.Text)
        g_nActiveOperation = ACT_NONE
        x9qobj.ProgressStatus = X9ProgressStatus.Go
        ' The licence flag is compared against rising numbers, each gating more features. A flag
        ' of 3, for example, passes this check (not below 2) but fails the image-QA check below
        ' (below 4). It would also fail the MICR check (below 16).
        If g_nAMPLibLicenseFlag < 2 And B_OpDecompression.Checked = True Then
            s_err_msg = String.Format("This computer is not licensed for AMPLib functions. Please contact GaldaLin sales for additional licenses or turn off the Decompression option in the Test Selection tab and try again.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If g_nAMPLibLicenseFlag < 4 And (B_OpImageDarkness.Checked = True Or B_OpSpotNoise.Checked = True Or B_OpImageSkew.Checked = True Or B_OpCorners.Checked = True) Then
            s_err_msg = String.Format("This computer is not licensed for image QA AMPLib functions. Please contact GaldaLin sales for additional licenses.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If g_nAMPLibLicenseFlag < 16 And B_OpMICRMismatch.Checked = True Then
            s_err_msg = String.Format("This computer is not licensed for AMPLib MICR testing. Please contact GaldaLin sales for additional licenses or turn off the MICR Match option in the Test Selection tab and try again.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' MICR Match, darkness, spot noise, skew and turned-corner tests each need Decompression
        ' to be selected. Each is checked on its own, so the user sees only the first conflict
        ' found.
        If B_OpMICRMismatch.Checked = True And B_OpDecompression.Checked = False Then
            s_err_msg = String.Format("Decompression must be selected to activate MICR Match testing. Click on Decompression in the Test Selection tab and try again.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return

        End If
        If B_OpImageDarkness.Checked = True And B_OpDecompression.Checked = False Then
            s_err_msg = String.Format("Decompression must be selected to activate darkness IQA testing. Click on Decompression in the Test Selection tab and try again.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If B_OpSpotNoise.Checked = True And B_OpDecompression.Checked = False Then
            s_err_msg = String.Format("Decompression must be selected to activate spot noise IQA testing. Click on Decompression in the Test Selection tab and try again.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If B_OpImageSkew.Checked = True And B_OpDecompression.Checked = False Then
            s_err_msg = String.Format("Decompression must be selected to activate image skew IQA testing. Click on Decompression in the Test Selection tab and try again.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If B_OpCorners.Checked = True And B_OpDecompression.Checked = False Then
            s_err_msg = String.Format("Decompression must be selected to activate turned corner IQA testing. Click on Decompression in the Test Selection tab and try again.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' An empty working directory defaults to an "Images" folder beside the input file. For an
        ' input in folder F this gives F\Images, and the value is kept in VBG for later runs.
        If VBG.g_ax9workingDir.Length = 0 Then
            VBG.g_ax9workingDir = Path.GetDirectoryName(T_Filename.Text) & "\" & "Images"
        End If
        If VBG.g_ax9workingDir.Length > 0 Then
            tmp = VBG.g_ax9workingDir
            ' The folder is created when it is missing. Only a failure to create it aborts the
            ' run, with a message asking for a new value.
            If Directory.Exists(tmp) = False Then
                Try
                    Directory.CreateDirectory(tmp)
                Catch
                    s_err_msg = String.Format("The working directory specified does not exist. Reenter a new value in the Files Setup tab and try again.")
                    MessageBox.Show(s_err_msg, "X9.37 QA Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End Try
            End If
        End If
        ' The results directory gets the same treatment, defaulting to a "Results" folder beside
        ' the input file.
        If VBG.g_ax9resultsDir.Length = 0 Then
            VBG.g_ax9resultsDir = Path.GetDirectoryName(T_Filename.Text) & "\" & "Results"
        End If
        If VBG.g_ax9resultsDir.Length > 0 Then
            res_dir = VBG.g_ax9resultsDir
            If Directory.Exists(res_dir) = False Then
                Try
                    Directory.CreateDirectory(res_dir)
                Catch
                    s_err_msg = String.Format("The results directory specified does not exist. Reenter a new value in the Files Setup tab and try again.")
                    MessageBox.Show(s_err_msg, "X9.37 QA Test", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End Try
            End If
            image_name = Path.GetFileName(T_Filename.Text)
            ' The results XML is named after the whole input file name plus ".xml", so in.x9
            ' becomes in.x9.xml. An old copy is deleted so the run cannot leave stale results
            ' behind. A failed delete is ignored and the run continues.
            f_name = Path.Combine(res_dir, image_name) & ".xml"
            If File.Exists(f_name) Then
                Try
                    File.Delete(f_name)
                Catch

                End Try
            End If
        End If
        ' The status box shows a neutral black-on-white "Analyzing" message until the run finishes
        ' and the outcome recolours it.
        f_name = "Analyzing X9.37 File ..."
        T_QualifierStatus.Text = f_name
        T_QualifierStatus.BackColor = System.Drawing.Color.White
        T_QualifierStatus.ForeColor = System.Drawing.Color.Black
        ' The last count is cleared before the run. It is set again from n_nonconforming after the
        ' run.
        g_nLastNonConformingCount = 0
        Dim dep_pc_size As Integer
        Dim n_byte_order As Integer

        ' The check box is stored as 1 or 0 here and turned back into a Boolean when it is passed
        ' to x9qobj.DepositSlipAsPCSize.
        If B_DepositSlipAsPCSize.Checked = True Then
            dep_pc_size = 1
        Else
            dep_pc_size = 0
        End If
        If B_TestAllItems.Checked = True Then
            x9qobj.EnableTestAllItems = True
        Else
            x9qobj.EnableTestAllItems = False
        End If
        If B_TestMicrUpsideDown.Checked = True Then
            x9qobj.EnableTestMicrUpsideDown = True
        Else
            x9qobj.EnableTestMicrUpsideDown = False
        End If
        ' ac_test adds up the selected TTP_IQA* constants. Each is added at most once, so the
        ' total stands for the exact set of chosen tests. The darkness option is not added here.
        SetTIFFTagTests(test_opts)
        If B_OpSpotNoise.Checked = True Then
            ac_test += TTP_IQASPOTNOISE
        End If
        If B_OpImageSkew.Checked = True Then
            ac_test += TTP_IQAIMAGESKEW
        End If
        If B_OpCorners.Checked = True Then
            ac_test += TTP_IQATURNEDCORNERS
        End If

        If B_OpIRDMicrMismatch.Checked = True Then
            x9qobj.EnableIRDMicrMatch = True
        Else
            x9qobj.EnableIRDMicrMatch = False
        End If
        ' At this point nMinRCC has not been parsed and is still 0, so this early read depends
        ' only on whether the threshold box is enabled. Bad text quietly becomes 0 here. The same
        ' box is read again strictly after nMinRCC is parsed.
        If T_MinRCCThreshold.Enabled = True And nMinRCC = 0 Then
            Try
                dRCCThreshold = Convert.ToDouble(T_MinRCCThreshold.Text)
            Catch excpt As FormatException
                dRCCThreshold = 0
            End Try
        Else
            dRCCThreshold = 0
        End If
        ' Each parameter group is parsed in its own Try block, so the error message names the
        ' group that failed. An empty or non-numeric box raises FormatException, which puts a
        ' group-specific error in the status box and ends the handler.
        Try
            dMinW = Convert.ToDouble(T_DimMinWidth.Text)
            dMaxW = Convert.ToDouble(T_DimMaxWidth.Text)
            dMinH = Convert.ToDouble(T_DimMinHeight.Text)
            dMaxH = Convert.ToDouble(T_DimMaxHeight.Text)
            dMinPCW = Convert.ToDouble(T_PCDimMinWidth.Text)
            dMaxPCW = Convert.ToDouble(T_PCDimMaxWidth.Text)
            dMinPCH = Convert.ToDouble(T_PCDimMinHeight.Text)
            dMaxPCH = Convert.ToDouble(T_PCDimMaxHeight.Text)
            dMaxHD = Convert.ToDouble(T_DimMaxHeightDelta.Text)
            dMaxWD = Convert.ToDouble(T_DimMaxWidthDelta.Text)
        Catch excpt As FormatException
            f_name = "Test File image dimension parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading one of the image dimension parameters.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try
        ' Whole-number groups such as compression sizes also catch OverflowException. Text outside
        ' the Int32 range is reported the same way as text that is not a number.
        Try
            nMinFSize = Convert.ToInt32(T_CompMinFrontSize.Text)
            nMaxFSize = Convert.ToInt32(T_CompMaxFrontSize.Text)
            nMinBSize = Convert.ToInt32(T_CompMinBackSize.Text)
            nMaxBSize = Convert.ToInt32(T_CompMaxBackSize.Text)
        Catch excpt As Exception When TypeOf excpt Is FormatException OrElse TypeOf excpt Is OverflowException
            f_name = "Test File image compression parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading one of the image compression parameters.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try
        Try
            dMinFDark = Convert.ToDouble(T_DarkMinFront.Text)
            dMaxFDark = Convert.ToDouble(T_DarkMaxFront.Text)
            dMinBDark = Convert.ToDouble(T_DarkMinBack.Text)
            dMaxBDark = Convert.ToDouble(T_DarkMaxBack.Text)
        Catch excpt As FormatException
            f_name = "Test File image darkness parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading one of the image darkness parameters.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try
        Try
            nConfAuxOnUs = Convert.ToDouble(T_ConfMinAuxOnUs.Text)
            nConfRoute = Convert.ToDouble(T_ConfMinRoute.Text)
            nConfOnUs = Convert.ToDouble(T_ConfMinOnUs.Text)
            nConfAmount = Convert.ToDouble(T_ConfMinAmount.Text)
        Catch excpt As FormatException
            f_name = "Test File MICR match confidence parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading one of the MICR match confidence parameters.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try
        Try
            ' The minimum MICR read confidence decides below whether the threshold for items not
            ' originally on paper applies. It is only used when this value is 0.
            nMinRCC = Convert.ToDouble(T_MinMicrConfidence.Text)
        Catch excpt As FormatException
            f_name = "Test File MICR read confidence parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading the MICR read confidence parameter.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try

        ' This second read of the threshold runs only when the box is enabled and the minimum
        ' confidence is 0. Unlike the first read, a format error here aborts the run.
        If T_MinRCCThreshold.Enabled = True And nMinRCC = 0 Then
        Try
            dRCCThreshold = Convert.ToDouble(T_MinRCCThreshold.Text)
        Catch excpt As FormatException
            f_name = "Test File Not Originally Paper MICR read threshold parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading the MICR Not Originally Paper threshold parameter.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try
        End If

        Try

            dFrontSkew = Convert.ToDouble(T_FrontSkew.Text)
            dBackSkew = Convert.ToDouble(T_BackSkew.Text)
        Catch excpt As FormatException
            f_name = "Test File image skew parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading one of the image skew parameters.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try
        Try
            dFTCUpperLeft = Convert.ToDouble(T_FTCUpperLeft.Text)
            dFTCLowerLeft = Convert.ToDouble(T_FTCLowerLeft.Text)
            dFTCUpperRight = Convert.ToDouble(T_FTCUpperRight.Text)
            dFTCLowerRight = Convert.ToDouble(T_FTCLowerRight.Text)
        Catch excpt As FormatException
            f_name = "Test File front image torn corner parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading one of the front torn corner parameters.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try
        Try
            dBTCUpperLeft = Convert.ToDouble(T_BTCUpperLeft.Text)
            dBTCLowerLeft = Convert.ToDouble(T_BTCLowerLeft.Text)
            dBTCUpperRight = Convert.ToDouble(T_BTCUpperRight.Text)
            dBTCLowerRight = Convert.ToDouble(T_BTCLowerRight.Text)
        Catch excpt As FormatException
            f_name = "Test File back image torn corner parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading one of the back torn corner parameters.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try
        Try
            nFSWidth = Convert.ToInt32(T_SpotFrontWidth.Text)
            nFSHeight = Convert.ToInt32(T_SpotFrontHeight.Text)
            nFSDensity = Convert.ToInt32(T_SpotFrontDensity.Text)
        Catch excpt As Exception When TypeOf excpt Is FormatException OrElse TypeOf excpt Is OverflowException
            f_name = "Test File front image spot parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading one of the front spot parameters.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try
        Try
            nBSWidth = Convert.ToInt32(T_SpotBackWidth.Text)
            nBSHeight = Convert.ToInt32(T_SpotBackHeight.Text)
            nBSDensity = Convert.ToInt32(T_SpotBackDensity.Text)
        Catch excpt As Exception When TypeOf excpt Is FormatException OrElse TypeOf excpt Is OverflowException
            f_name = "Test File back image spot parameter error"
            T_QualifierStatus.Text = f_name
            s_err_msg = String.Format("There was a problem reading one of the back spot parameters.")
            MessageBox.Show(s_err_msg, "X9.37 QA Test")
            Return
        End Try
        ' image_working ends up as the VBG working directory or an empty string. The earlier
        ' default normally fills that directory in first.
        If VBG.g_ax9workingDir.Length = 0 Then
            image_working = ""
        Else
            image_working = VBG.g_ax9workingDir
        End If
        ' CInt rounds to the nearest whole number and sends halves to the even neighbour. A
        ' confidence of 72.5 is sent as 72, and 73.5 as 74.
        x9qobj.MinMicrConfidence = CInt(nMinRCC)
        x9qobj.WorkingDirectory = image_working
        x9qobj.SetQACompressionSizeParams(nMinFSize, nMaxFSize, nMinBSize, nMaxBSize)
        x9qobj.SetQAConfidenceParams(nConfAuxOnUs, nConfRoute, nConfOnUs, nConfAmount)
        x9qobj.SetQADarknessParams(dMinFDark, dMaxFDark, dMinBDark, dMaxBDark)
        ' The dimension setters take their minimums before their maximums (width, height, then the
        ' height and width deltas). This order differs from the order of the text boxes on the
        ' form.
        x9qobj.SetQADimensionParams(dMinW, dMinH, dMaxW, dMaxH, dMaxHD, dMaxWD)
        x9qobj.SetQAPCDimensionParams(dMinPCW, dMinPCH, dMaxPCW, dMaxPCH)
        x9qobj.DepositSlipAsPCSize = dep_pc_size <> 0
        x9qobj.SetQACornerParams(dFTCUpperLeft, dFTCLowerLeft, dFTCUpperRight, dFTCLowerRight, dBTCUpperLeft, dBTCLowerLeft, dBTCUpperRight, dBTCLowerRight)
        x9qobj.SetQASkewParams(dFrontSkew, dBackSkew)
        x9qobj.SetQASpotParams(nFSWidth, nFSHeight, nFSDensity, nBSWidth, nBSHeight, nBSDensity)
        ' Byte order maps Intel to 1, Motorola to 2, and any other choice to 0. Encoding below
        ' maps EBCDIC to 1, ASCII to 2, and anything else to 0.
        If FBO_Intel.Checked = True Then
            n_byte_order = 1
        ElseIf FBO_Motorola.Checked = True Then
            n_byte_order = 2
        Else
            n_byte_order = 0
        End If
        If FCT_EBCDIC.Checked = True Then
            n_encoding = 1
        ElseIf FCT_ASCII.Checked = True Then
            n_encoding = 2
        Else
            n_encoding = 0
        End If
        x9qobj.SetQATypeParams(n_byte_order, n_encoding)
        x9qobj.DestinationFile = ""      'reset from most recently saved results file
        ' The Build*Filename calls must run before their VBG file names are copied into x9qobj's
        ' PickFile, ReportFile and AnalysisFile below.
        BuildSuspectsFilename()
        BuildReportFilename()
        BuildAnalysisFilename()
        ' When the minimum confidence is 0, a threshold above 50 switches IRD MICR matching off
        ' and passes the threshold as a whole number. For example, a threshold of 60 with
        ' confidence 0 gives IRD match off and a threshold of 60. A threshold of 40 leaves both
        ' settings as the check box set them.
        If nMinRCC = 0 And dRCCThreshold > 50.0 Then
            x9qobj.EnableIRDMicrMatch = False
            x9qobj.NotOriginallyPaperThreshold = CInt(dRCCThreshold)
        End If

        x9qobj.PickFile = VBG.g_PickFile
        x9qobj.ReportFile = VBG.g_ReportFile
        x9qobj.AnalysisFile = VBG.g_AnalysisFile
        ' The run and correct buttons are disabled and the operation is marked ACT_QUALIFY while
        ' the library call runs. Both are restored after the call.
        QualifierGo.Enabled = False
        CorrectorGoAll.Enabled = False
        CorrectorGoBadChar.Enabled = False
        g_nActiveOperation = ACT_QUALIFY

        Marshal.GetHINSTANCE(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0))
        Me.Cursor = Cursors.WaitCursor
        Dim progf As ProgressDialog
        ' The form shows its own progress dialog, bound to x9qobj, with a zeroed first update. The
        ' library's own dialog is switched off, and progress updates are routed to
        ' progf.progressFunc through ProgressCallback.
        progf = New ProgressDialog(x9qobj)
        progf.progressFunc(0, 0, "")
        progf.Show(Me)
        progf.Refresh()
        x9qobj.ShowProgressDialog = False
        x9qobj.ProgressCallback = AddressOf progf.progressFunc
        ' Only one of the two library calls runs. The bad-character scan leaves n_nonconforming at
        ' 0, s_report empty and n_summary at 0, so that path records a count of 0 and never writes
        ' a summary file. The full test returns its count, report text and summary flag through
        ' these variables.
        If B_OpBadChars.Checked = True Then
            n_return_code = x9qobj.BadCharCorrection(T_Filename.Text)
        Else
            n_return_code = x9qobj.TestExchangeReadyEx(T_Filename.Text, ftest, test_opts, ac_test, n_nonconforming, s_report, n_summary)
        End If
        ' The dialog is closed and disposed straight after the call returns, since the call blocks
        ' until the run is finished.
        progf.Close()
        progf.Dispose()

        Me.Cursor = Cursors.Default
        QualifierGo.Enabled = True
        CorrectorGoAll.Enabled = True
        CorrectorGoBadChar.Enabled = True
        ' For a full test the status shows the count with the general "g" format, so 3 becomes
        ' "Non-Conforming Count = 3". The box is light green for 0 and misty rose for any other
        ' count. The return-code branches below may overwrite this text.
        If B_OpBadChars.Checked = False Then
            f_name = VB.Format(n_nonconforming, "g")
            tmp = "Non-Conforming Count = " & f_name
            T_QualifierStatus.Text = tmp
            If n_nonconforming = 0 Then
                T_QualifierStatus.BackColor = System.Drawing.Color.LightGreen
            Else
                T_QualifierStatus.BackColor = System.Drawing.Color.MistyRose
            End If
        End If
        g_nLastNonConformingCount = n_nonconforming
        ' Bad-character results are read only from the return code. A 0 return means pass, and
        ' invalid characters send the user to the correction tab. I/O errors and any other code
        ' get a failure message, and for other codes the text comes from x9qobj.GetMessage.
        If B_OpBadChars.Checked = True Then
            If n_return_code = 0 Then
                T_QualifierStatus.BackColor = System.Drawing.Color.LightGreen
                T_QualifierStatus.Text = "Pass - No bad characters detected"
                msg_name = "X9.37 Bad Characters Test"
                s_err_msg = "Pass - the test completed with no errors. No invalid characters were detected."
                MessageBox.Show(s_err_msg, msg_name)

            ElseIf n_return_code = X9Result.InvalidCharsInSourceFile Then
                T_QualifierStatus.BackColor = System.Drawing.Color.MistyRose
                T_QualifierStatus.Text = "Invalid characters detected in X9.37 file - correction needed"
                msg_name = "X9.37 Bad Characters Detected"
                s_err_msg = "Proceed to the Correct X9.37 tab, specify a destination file, and press the Correct Bad Characters button to replace the invalid characters with asterisks (*)."
                MessageBox.Show(s_err_msg, msg_name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ElseIf n_return_code = X9Result.IOError Then
                s_err_msg = "I/O error or file format problem - use View Details->Log for more information."
                T_QualifierStatus.Text = s_err_msg
                T_QualifierStatus.BackColor = System.Drawing.Color.White
                T_QualifierStatus.ForeColor = System.Drawing.Color.Black
                msg_name = "The test experienced an I/O error or file format problem. Use the menu" & Chr(13) & Chr(10) & "option View Details->Log for more information."
                MessageBox.Show(msg_name, "X9.37 Bad Character Test Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                If s_report.Length > 0 Then
                    MessageBox.Show(s_report, "X9.37 Qualifier Report")
                End If
            Else
                x9qobj.GetMessage(n_return_code, s_err_msg)
                T_QualifierStatus.Text = s_err_msg
                T_QualifierStatus.BackColor = System.Drawing.Color.White
                T_QualifierStatus.ForeColor = System.Drawing.Color.Black
                msg_name = "The test experienced the following AX9Lib problem: " & s_err_msg
                MessageBox.Show(msg_name, "X9.37 Bad Character Test Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                If s_report.Length > 0 Then
                    MessageBox.Show(s_report, "X9.37 Qualifier Report")
                End If
            End If
        ElseIf n_return_code = 0 Then
            MessageBox.Show(s_report, "Pass - X9.37 QA Test Successful")
        ElseIf n_return_code = X9Result.NonConforming Or n_return_code = X9Result.X91_conversion_error_unable_to_balance_but_complete Or n_return_code = X9Result.X91_conversion_success_with_nonprintable_bad_data_in_field_removed Or n_return_code = X9Result.X91_Warning_IAC_not_a_legal_value_for_encoding Then
            msg_name = "X9.37 Qualifier Report"
            f_name = VB.Format(n_nonconforming, "g")
            s_err_msg = " - Non-Conforming Count = " & f_name
            msg_name = msg_name & s_err_msg
            If n_nonconforming > 0 Then
                MessageBox.Show(s_report, msg_name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                MessageBox.Show(s_report, msg_name)
            End If
        ElseIf n_return_code = X9Result.X91_conversion_error_unable_to_balance_and_incomplete Then
            If B_OpBalance.Checked = True Then
                If n_nonconforming = 0 Then
                    s_err_msg = "The file did not balance"
                    T_QualifierStatus.Text = s_err_msg
                    T_QualifierStatus.BackColor = System.Drawing.Color.MistyRose
                    msg_name = "X9.37 Qualifier Report"
                    s_err_msg = " - The file did not balance"
                    msg_name = msg_name & s_err_msg
                    MessageBox.Show(s_report, msg_name)
                Else
                    msg_name = "X9.37 Qualifier Report"
                    f_name = VB.Format(n_nonconforming, "g")
                    s_err_msg = " - Non-Conforming Count = " & f_name
                    msg_name = msg_name & s_err_msg
                    MessageBox.Show(s_report, msg_name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            Else
                msg_name = "X9.37 Qualifier Report"
                f_name = VB.Format(n_nonconforming, "g")
                s_err_msg = " - Non-Conforming Count = " & f_name
                msg_name = msg_name & s_err_msg
                If n_nonconforming > 0 Then
                    MessageBox.Show(s_report, msg_name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show(s_report, msg_name)
                End If
            End If
        ElseIf n_return_code = X9Result.WrongFileType Then
            If B_OpType.Checked = True Then
                If n_nonconforming = 0 Then
                    s_err_msg = "The file type did not match current parameters"
                    T_QualifierStatus.Text = s_err_msg
                    T_QualifierStatus.BackColor = System.Drawing.Color.MistyRose
                    msg_name = "X9.37 Qualifier Report"
                    s_err_msg = " - The file type did not match"
                    msg_name = msg_name & s_err_msg
                    MessageBox.Show(s_report, msg_name)
                Else
                    msg_name = "X9.37 Qualifier Report"
                    f_name = VB.Format(n_nonconforming, "g")
                    s_err_msg = " - Non-Conforming Count = " & f_name
                    msg_name = msg_name & s_err_msg
                    MessageBox.Show(s_report, msg_name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            Else
                msg_name = "X9.37 Qualifier Report"
                f_name = VB.Format(n_nonconforming, "g")
                s_err_msg = " - Non-Conforming Count = " & f_name
                msg_name = msg_name & s_err_msg
                If n_nonconforming > 0 Then
                    MessageBox.Show(s_report, msg_name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show(s_report, msg_name)
                End If
            End If
        ElseIf n_return_code = X9Result.InvalidCharsInSourceFile Then
            s_err_msg = "Invalid characters were detected in the X9.37 file."
            T_QualifierStatus.Text = s_err_msg
            T_QualifierStatus.BackColor = System.Drawing.Color.White
            T_QualifierStatus.ForeColor = System.Drawing.Color.Black
            msg_name = "The test detected invalid characters which need to be corrected."
            MessageBox.Show(msg_name, "X9.37 QA Test Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            If s_report.Length > 0 Then
                MessageBox.Show(s_report, "X9.37 Qualifier Report")
            End If
        ElseIf n_return_code = X9Result.IOError Then
            s_err_msg = "I/O error or file format problem - use View Details->Log for more information."
            T_QualifierStatus.Text = s_err_msg
            T_QualifierStatus.BackColor = System.Drawing.Color.White
            T_QualifierStatus.ForeColor = System.Drawing.Color.Black
            msg_name = "The test experienced an I/O error or file format problem. Use the menu" & Chr(13) & Chr(10) & "option View Details->Log for more information."
            MessageBox.Show(msg_name, "X9.37 QA Test Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            If s_report.Length > 0 Then
                MessageBox.Show(s_report, "X9.37 Qualifier Report")
            End If
        Else
            x9qobj.GetMessage(n_return_code, s_err_msg)
            T_QualifierStatus.Text = s_err_msg
            T_QualifierStatus.BackColor = System.Drawing.Color.White
            T_QualifierStatus.ForeColor = System.Drawing.Color.Black
            msg_name = "The test experienced the following AX9Lib problem: " & s_err_msg
            MessageBox.Show(msg_name, "X9.37 QA Test Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            If s_report.Length > 0 Then
                MessageBox.Show(s_report, "X9.37 Qualifier Report")
            End If
        End If
        ' A positive license flag marks the qualifier as the only current result and copies the
        ' results files. Without one, every result flag is cleared and nothing is copied.
        If g_nActiveLicenseFlag > 0 Then
            g_nActiveCorrectorResult = 0
            g_nActiveQualifierResult = 1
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
        ' A summary file is written only when the library returned a positive summary value. If
        ' the results directory is still empty, the .sum file goes into the working or Images
        ' folder and the results directory is then defaulted for later use.
        If n_summary > 0 Then
            If VBG.g_ax9resultsDir.Length = 0 Then
                If VBG.g_ax9workingDir.Length = 0 Then
                    res_path = Path.GetDirectoryName(T_Filename.Text) & "\" & "Images"
                Else
                    res_path = VBG.g_ax9workingDir
                End If
                VBG.g_ax9resultsDir = Path.GetDirectoryName(T_Filename.Text) & "\" & "Results"
            Else
                res_path = VBG.g_ax9resultsDir
            End If

            ' The summary is named after the input file plus ".sum", so in.x9 becomes in.x9.sum.
            ' Deleting an existing file first means the new report replaces the old one, rather
            ' than only overwriting its first bytes.
            sumfile = res_path & "\" & Path.GetFileName(T_Filename.Text) & ".sum"
            Try
                If File.Exists(sumfile) Then
                    File.Delete(sumfile)
                End If
                ' File number 1 is fixed here and must be closed before any other code opens that
                ' number. Any failure to delete, open or write shows one message and does not end
                ' the handler.
                FileOpen(1, sumfile, OpenMode.Binary, OpenAccess.Default, OpenShare.Default, -1)
                FilePut(1, s_report)
                ' Closes file 1.
                FileClose(1)
            Catch
                MessageBox.Show("There was a problem creating the summary file.", "X9.37 QA Test")
            End Try
        End If
        ' The active operation is set back to ACT_NONE whatever the result, so the next run is not
        ' refused by the activity check.
        g_nActiveOperation = ACT_NONE
    End Sub


End Class
