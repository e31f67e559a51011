' Holds the application's settings as public string fields and moves them between memory and a
' text file of "Key=value" lines. F_LoadSettings first resets every field to starting values and
' lets a registry file-association command replace the default X9 viewer path. It then reads the
' file through F_LoadSettingsFile, which fills the fields whose keys match and supplies fallbacks
' for some empty values. F_SaveSettings picks the same path, the alternate INI in the shared
' globals or else X9Qualifier.ini in the original directory, and F_SaveSettingsFile overwrites
' that file with every field. F_SetDefaultSettings resets the fields without touching the disk.
' After a load or reset, log, working-directory and results-directory settings are copied into the
' shared vbax9globals object.
Imports System.IO
Imports Microsoft.Win32

Class VBAX9FileIO


    ''' <summary>
    ''' Shared globals object supplied by the constructor. This class reads the alternate INI path,
    ''' the original directory and logMessage from it, and writes g_LogFile, g_LogEnable,
    ''' g_defaultSettings and the working and results directories back to it.
    ''' </summary>
    Private VBG As vbax9globals

    '	4- Editing Tab
    Public MAXINPUTFILENAMESINDEX As Integer = 4

    ''' <summary>
    ''' Every setting is held as text, including numbers and Yes/No switches. Nothing in this class
    ''' parses or range-checks them, and each is written and read back verbatim. These initializers
    ''' apply only until F_LoadSettings or F_SetDefaultSettings overwrites them.
    ''' </summary>
    Public s_LogFile As String = "qlog.txt"
    Public s_LogEnable As String = "Yes"
    ''' <summary>
    ''' Reset in F_SaveSettings when a new settings file is created, but never written to or read
    ''' from the file. The path actually used for loading and saving comes from VBG.g_AlternateINI.
    ''' </summary>
    Public s_AlternateINI As String = ""
    ''' <summary>
    ''' After every successful file open, F_LoadSettingsFile copies this value into
    ''' s_InputFilenames(0).
    ''' </summary>
    Public s_FileName As String = ""
    ''' <summary>
    ''' An upper bound of 4 gives five slots, indices 0 to 4, one for each
    ''' InputFileName0..InputFileName4 key. Slot 0 is overwritten from s_FileName after loading, so
    ''' a saved InputFileName0 value does not survive a reload unless it equals FileName.
    ''' </summary>
    Public s_InputFilenames(4) As String
    Public s_AuxFileName As String = ""
    Public s_WorkingDirectory As String = ""
    Public s_ResultsDirectory As String = ""
    Public s_DestinationFile As String = ""
    Public s_DestinationCorrectMicrFile As String = ""
    Public s_SourceConvertToUCD As String = ""
    Public s_DestinationConvertToUCD As String = ""

    ''' <summary>
    ''' Report, pick and analysis file names start empty and have no fallback after loading, so an
    ''' empty saved value stays empty.
    ''' </summary>
    Public s_ReportFile As String = ""
    Public s_PickFile As String = ""
    Public s_AnalysisFile As String = ""

    ''' <summary>
    ''' The four record version fields start as "1", and F_LoadSettingsFile restores "1" when the
    ''' file holds them with an empty value.
    ''' </summary>
    Public s_ReturnCodeData As String = ""
    Public s_SourceRec61Version As String = ""
    Public s_DestRec61Version As String = ""
    Public s_SourceRec68Version As String = ""
    Public s_DestRec68Version As String = ""

    ''' <summary>
    ''' Encoding and byte order values are stored as words. "EBCDIC" and "Intel" are both the
    ''' starting values and the fallbacks for an empty saved value.
    ''' </summary>
    Public s_Encoding As String = ""
    Public s_ByteOrder As String = ""
    Public s_OpTypeEncoding As String = ""
    Public s_OpTypeByteOrder As String = ""
    Public s_TIFFByteOrder As String = ""
    ''' <summary>
    ''' Image conversion and repair switches hold "Yes" or "No". RepairMaxImageSize and
    ''' RepairThreshold hold numeric text with fallbacks of 140000 and 6.
    ''' </summary>
    Public s_ConvertImages As String = ""
    Public s_ConvertNonABAtoCredit As String = ""
    Public s_RepairImages As String = ""
    Public s_TIFFCorrectRepairImages As String = ""
    Public s_TIFFCorrectSingleFile As String = ""
    Public s_RepairMaxImageSize As String = ""
    Public s_RepairThreshold As String = ""

    ''' <summary>
    ''' Dimension limits are kept as decimal text. Their starting values in F_LoadSettings are not
    ''' the same as the values F_SetDefaultSettings and the empty-value fallbacks use.
    ''' </summary>
    Public s_DimMinWidth As String = ""
    Public s_DimMaxWidth As String = ""
    Public s_DimMinHeight As String = ""
    Public s_DimMaxHeight As String = ""
    Public s_PCDimMinWidth As String = ""
    Public s_PCDimMaxWidth As String = ""
    Public s_PCDimMinHeight As String = ""
    Public s_PCDimMaxHeight As String = ""
    Public s_DimMaxHeightDelta As String = ""
    Public s_DimMaxWidthDelta As String = ""

    ''' <summary>
    ''' Compressed size limits are kept as integer text. Their starting values likewise differ
    ''' between F_LoadSettings and F_SetDefaultSettings.
    ''' </summary>
    Public s_CompMinFrontSize As String = ""
    Public s_CompMaxFrontSize As String = ""
    Public s_CompMinBackSize As String = ""
    Public s_CompMaxBackSize As String = ""

    Public s_DarkMinFront As String = ""
    Public s_DarkMaxFront As String = ""
    Public s_DarkMinBack As String = ""
    Public s_DarkMaxBack As String = ""

    ''' <summary>
    ''' Confidence thresholds are kept as decimal text. Every path that sets them uses the same
    ''' numbers: 94.0 for the aux on-us, route and on-us fields, 0.0 for amount, 80.0 for MICR
    ''' confidence and 100.0 for RCC threshold.
    ''' </summary>
    Public s_ConfMinAuxOnUs As String = ""
    Public s_ConfMinRoute As String = ""
    Public s_ConfMinOnUs As String = ""
    Public s_ConfMinAmount As String = ""
    Public s_MinMicrConfidence As String = ""
    Public s_MinRCCThreshold As String = ""

    Public s_FrontSkew As String = ""
    Public s_BackSkew As String = ""

    ''' <summary>
    ''' Corner values for the front (FTC) and back (BTC) images. All eight default to "1.0" on every
    ''' reset and empty-value fallback path.
    ''' </summary>
    Public s_FTCUpperLeft As String = ""
    Public s_FTCLowerLeft As String = ""
    Public s_FTCUpperRight As String = ""
    Public s_FTCLowerRight As String = ""
    Public s_BTCUpperLeft As String = ""
    Public s_BTCLowerLeft As String = ""
    Public s_BTCUpperRight As String = ""
    Public s_BTCLowerRight As String = ""

    ''' <summary>
    ''' Spot width, height and density for front and back. They default to "3", "3" and "500" on
    ''' every reset and fallback path.
    ''' </summary>
    Public s_FrontSpotWidth As String = ""
    Public s_FrontSpotHeight As String = ""
    Public s_FrontSpotDensity As String = ""
    Public s_BackSpotWidth As String = ""
    Public s_BackSpotHeight As String = ""
    Public s_BackSpotDensity As String = ""

    ''' <summary>
    ''' Test switches holding "Yes" or "No". Unlike the numeric settings, none of the fields from
    ''' here down to s_CB_OpenAnalysis gets a fallback after loading, so a value saved empty stays
    ''' empty.
    ''' </summary>
    Public s_DepositSlipAsPCSize As String = ""
    Public s_TestAllItems As String = ""
    Public s_TestMicrUpsideDown As String = ""
    Public s_OpValidEOFB As String = ""
    Public s_OpCompG4 As String = ""
    Public s_OpCompSize As String = ""
    Public s_OpDimensions As String = ""
    Public s_OpDecompression As String = ""
    Public s_OpDarkness As String = ""
    Public s_OpSpotNoise As String = ""
    Public s_OpImageSkew As String = ""
    Public s_OpCorners As String = ""
    Public s_OpMICRMismatch As String = ""
    Public s_OpIRDMicrMismatch As String = ""
    Public s_OpResolution As String = ""
    Public s_OpBW As String = ""
    Public s_OpMissingImage As String = ""
    Public s_OpNotTIFF As String = ""
    Public s_OpWrongDataType As String = ""
    Public s_OpDataMismatch As String = ""
    Public s_OpOrientation As String = ""
    Public s_OpMultipleStrips As String = ""
    Public s_OpX937Format As String = ""

    Public s_OpRes200dpi As String = ""
    Public s_OpFillOrder As String = ""
    Public s_OpPhotoInterp As String = ""
    Public s_OpEndianDir As String = ""
    Public s_OpMissingTags As String = ""
    Public s_OPTIFFOptions As String = ""
    Public s_OpSubFile As String = ""
    Public s_OpPrivateTags As String = ""
    Public s_OpPrintReady As String = ""
    Public s_OpBalance As String = ""
    Public s_OpType As String = ""
    Public s_OpBadChars As String = ""
    Public s_T_TIFFCorrectorSource As String = ""
    Public s_T_TIFFCorrectorDest As String = ""
    Public s_C_AnalyzerICLFormat As String = ""
    Public s_CB_OpenAnalysis As String = ""
    ''' <summary>
    ''' Program paths for the three viewers. F_LoadSettings may replace the X9 viewer path with the
    ''' one found in the registry, and an empty saved value for any of the three falls back to a
    ''' fixed path.
    ''' </summary>
    Public s_X9Viewer As String = ""
    Public s_XMLViewer As String = ""
    Public s_txtViewer As String = ""


    ''' <summary>
    ''' Stores the shared globals reference and blanks the five input slots. Every other field keeps
    ''' its declaration initializer until a load or reset runs. ByRef has no further effect here,
    ''' because the parameter is never reassigned.
    ''' </summary>
    Public Sub New(ByRef ax9globals As vbax9globals)
        VBG = ax9globals
        s_InputFilenames(0) = ""
        s_InputFilenames(1) = ""
        s_InputFilenames(2) = ""
        s_InputFilenames(3) = ""
        s_InputFilenames(4) = ""
    End Sub

    ''' <summary>
    ''' Returns the text after the first "=" in a settings line. For "Key=a=b" the result is "a=b",
    ''' so values containing "=" round-trip through the save and load methods.
    ''' </summary>
    Private Function F_GetValue(ByVal str As String) As String
    Dim i As Integer, j As Integer

        ' Scans for the first "=" and records its index in j.
        For i = 0 To str.Length - 1
            If str(i) = "=" Then
                j = i
                ' Pushing i past the last index makes Next end the loop, so only the first "=" is
                ' used.
                i = str.Length
            End If
        Next i
        ' When the line has no "=", j stays 0 and the result is the line minus its first
        ' character, so "abc" gives "bc". An empty line throws ArgumentOutOfRangeException here,
        ' which F_LoadSettingsFile catches and turns into an empty value.
        Return str.Substring(j + 1)

    End Function

    ''' <summary>
    ''' Returns the key part of a settings line, the text before the first "=". For
    ''' "LogFile=qlog.txt" the "=" is at index 7 and the result is "LogFile".
    ''' </summary>
    Private Function F_GetType(ByVal str As String) As String
        Dim i As Integer, j As Integer

        For i = 0 To str.Length - 1
            If str(i) = "=" Then
                j = i
                i = str.Length
            End If
        Next i
        ' With no "=", or an "=" at index 0, j is 0 and Left returns an empty string. An empty key
        ' matches no branch in F_LoadSettingsFile, so such lines are ignored.
        Return Left(str, j)

    End Function

    ''' <summary>
    ''' Closes the writer and then the underlying stream, each in its own Try. A failure while
    ''' closing the writer, such as a failed flush of buffered text, still lets the stream be
    ''' closed. It is called only from F_SaveSettingsFile's error paths, where either argument may
    ''' still be Nothing if its construction failed.
    ''' </summary>
    Private Sub CloseWriterQuietly(ByVal w As StreamWriter, ByVal s As FileStream)
        Try
            If w IsNot Nothing Then w.Close()
        Catch
        End Try
        Try
            If s IsNot Nothing Then s.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the settings path and writes all current fields to it, replacing any existing file.
    ''' Failures are reported to the user only through a message box; nothing is returned.
    ''' </summary>
    Public Sub F_SaveSettings()
    Dim ax9settingsfilename As String
    Dim filelen As Integer
    Dim creatingNewFile As Boolean = False

        ' A non-empty alternate INI path is used exactly as given, and in that case the current
        ' directory is left alone.
        If Not VBG.g_AlternateINI.Equals("") Then
            ax9settingsfilename = VBG.g_AlternateINI
        Else
            ' Adds the file name with or without a separator, depending on whether the directory
            ' already ends in a backslash. Both "C:\App\" and "C:\App" therefore give
            ' "C:\App\X9Qualifier.ini".
            filelen = Len(VBG.g_originalDir)
            If VBG.g_originalDir(filelen - 1) = "\" Then
                ax9settingsfilename = VBG.g_originalDir + "X9Qualifier.ini"
            Else
                ax9settingsfilename = VBG.g_originalDir + "\X9Qualifier.ini"
            End If
            ' Makes the original directory the process's current directory, so relative paths used
            ' later resolve against it. An IOException here aborts the save before anything is
            ' written.
            Try
                System.IO.Directory.SetCurrentDirectory(VBG.g_originalDir)
            Catch e As IOException
                MessageBox.Show("Unable to set current directory to: " + VBG.g_originalDir, "X9Qualifier Save Ini Error")
                Return
            End Try
        End If

        VBG.logMessage("Saving INI file: " + ax9settingsfilename)
        Dim fi As New FileInfo(ax9settingsfilename)

        ' FileInfo.Exists is False both for a missing file and for one whose existence cannot be
        ' determined. Either case takes the new-file branch below.
        If (fi.Exists = False) Then
            creatingNewFile = True
        End If

        If creatingNewFile Then
            ' The INI file does not exist.  We need to make sure all initial values are set
            s_LogFile = "qlog.txt"
            s_LogEnable = "Yes"
            s_AlternateINI = ""
        End If

        ' F_SaveSettingsFile returns False only for FileNotFoundException or another IOException.
        ' This message box is the only report of that failure.
        If Not F_SaveSettingsFile(ax9settingsfilename) Then
            MessageBox.Show("There was a problem: file creation failed or general I/O exception.", "X9Qualifier Save Ini Error")
        End If

    End Sub

    ''' <summary>
    ''' Writes every setting as one "Key=value" line to the given path and returns True on success.
    ''' It returns False when opening or writing raises FileNotFoundException or another
    ''' IOException; other exception types propagate to the caller. The loader matches keys rather
    ''' than positions, so line order does not matter, but each key string here must equal the one
    ''' F_LoadSettingsFile compares against.
    ''' </summary>
    Public Function F_SaveSettingsFile(ByVal strSaveFilename As String) As Boolean
    Dim ax9settingsfilename As String
    Dim i As Integer

        ax9settingsfilename = strSaveFilename
        VBG.logMessage("Saving INI file: " + ax9settingsfilename)

        Dim fileStream As FileStream = Nothing
        Dim writeStream As StreamWriter = Nothing
        Try
            ' FileMode.Create truncates an existing file, so a failure partway through leaves a
            ' shortened file rather than the old one.
            fileStream = New FileStream(ax9settingsfilename, FileMode.Create)
            ' StreamWriter without an encoding argument writes UTF-8, which the loader's
            ' StreamReader reads by default.
            writeStream = New StreamWriter(fileStream)

            ' A value containing a line break would be read back as two lines, with the second
            ' treated as an unrelated key. Values containing "=" are safe, because the loader
            ' splits only at the first one.
            writeStream.WriteLine("LogFile=" + s_LogFile)
            writeStream.WriteLine("LogEnable=" + s_LogEnable)
            writeStream.WriteLine("FileName=" + s_FileName)
            writeStream.WriteLine("AuxFileName=" + s_AuxFileName)
            writeStream.WriteLine("WorkingDirectory=" + s_WorkingDirectory)
            writeStream.WriteLine("ResultsDirectory=" + s_ResultsDirectory)
            writeStream.WriteLine("DestinationFile=" + s_DestinationFile)
            writeStream.WriteLine("SourceConvertToUCD=" + s_SourceConvertToUCD)
            writeStream.WriteLine("DestinationConvertToUCD=" + s_DestinationConvertToUCD)
            writeStream.WriteLine("DestinationCorrectMicrFile=" + s_DestinationCorrectMicrFile)

            writeStream.WriteLine("ReportFile=" + s_ReportFile)
            writeStream.WriteLine("PickFile=" + s_PickFile)
            writeStream.WriteLine("AnalysisFile=" + s_AnalysisFile)

            writeStream.WriteLine("ReturnCodeData=" + s_ReturnCodeData)
            writeStream.WriteLine("SourceRec61Version=" + s_SourceRec61Version)
            writeStream.WriteLine("DestRec61Version=" + s_DestRec61Version)
            writeStream.WriteLine("SourceRec68Version=" + s_SourceRec68Version)
            writeStream.WriteLine("DestRec68Version=" + s_DestRec68Version)

            writeStream.WriteLine("Encoding=" + s_Encoding)
            writeStream.WriteLine("ByteOrder=" + s_ByteOrder)
            writeStream.WriteLine("OpTypeEncoding=" + s_OpTypeEncoding)
            writeStream.WriteLine("OpTypeByteOrder=" + s_OpTypeByteOrder)
            writeStream.WriteLine("TIFFByteOrder=" + s_TIFFByteOrder)
            writeStream.WriteLine("ConvertImages=" + s_ConvertImages)
            writeStream.WriteLine("ConvertNonABAtoCredit=" + s_ConvertNonABAtoCredit)
            writeStream.WriteLine("RepairImages=" + s_RepairImages)
            writeStream.WriteLine("TIFFCorrectRepairImages=" + s_TIFFCorrectRepairImages)
            writeStream.WriteLine("TIFFCorrectSingleFile=" + s_TIFFCorrectSingleFile)
            writeStream.WriteLine("RepairMaxImageSize=" + s_RepairMaxImageSize)
            writeStream.WriteLine("RepairThreshold=" + s_RepairThreshold)

            writeStream.WriteLine("DimMinWidth=" + s_DimMinWidth)
            writeStream.WriteLine("DimMaxWidth=" + s_DimMaxWidth)
            writeStream.WriteLine("DimMinHeight=" + s_DimMinHeight)
            writeStream.WriteLine("DimMaxHeight=" + s_DimMaxHeight)
            writeStream.WriteLine("PCDimMinWidth=" + s_PCDimMinWidth)
            writeStream.WriteLine("PCDimMaxWidth=" + s_PCDimMaxWidth)
            writeStream.WriteLine("PCDimMinHeight=" + s_PCDimMinHeight)
            writeStream.WriteLine("PCDimMaxHeight=" + s_PCDimMaxHeight)
            writeStream.WriteLine("DimMaxHeightDelta=" + s_DimMaxHeightDelta)
            writeStream.WriteLine("DimMaxWidthDelta=" + s_DimMaxWidthDelta)

            writeStream.WriteLine("CompMinFrontSize=" + s_CompMinFrontSize)
            writeStream.WriteLine("CompMaxFrontSize=" + s_CompMaxFrontSize)
            writeStream.WriteLine("CompMinBackSize=" + s_CompMinBackSize)
            writeStream.WriteLine("CompMaxBackSize=" + s_CompMaxBackSize)

            writeStream.WriteLine("DarkMinFront=" + s_DarkMinFront)
            writeStream.WriteLine("DarkMaxFront=" + s_DarkMaxFront)
            writeStream.WriteLine("DarkMinBack=" + s_DarkMinBack)
            writeStream.WriteLine("DarkMaxBack=" + s_DarkMaxBack)

            writeStream.WriteLine("FrontSkew=" + s_FrontSkew)
            writeStream.WriteLine("BackSkew=" + s_BackSkew)

            writeStream.WriteLine("FTCUpperLeft=" + s_FTCUpperLeft)
            writeStream.WriteLine("FTCLowerLeft=" + s_FTCLowerLeft)
            writeStream.WriteLine("FTCUpperRight=" + s_FTCUpperRight)
            writeStream.WriteLine("FTCLowerRight=" + s_FTCLowerRight)
            writeStream.WriteLine("BTCUpperLeft=" + s_BTCUpperLeft)
            writeStream.WriteLine("BTCLowerLeft=" + s_BTCLowerLeft)
            writeStream.WriteLine("BTCUpperRight=" + s_BTCUpperRight)
            writeStream.WriteLine("BTCLowerRight=" + s_BTCLowerRight)

            writeStream.WriteLine("FrontSpotWidth=" + s_FrontSpotWidth)
            writeStream.WriteLine("FrontSpotHeight=" + s_FrontSpotHeight)
            writeStream.WriteLine("FrontSpotDensity=" + s_FrontSpotDensity)
            writeStream.WriteLine("BackSpotWidth=" + s_BackSpotWidth)
            writeStream.WriteLine("BackSpotHeight=" + s_BackSpotHeight)
            writeStream.WriteLine("BackSpotDensity=" + s_BackSpotDensity)

            writeStream.WriteLine("ConfMinAuxOnUs=" + s_ConfMinAuxOnUs)
            writeStream.WriteLine("ConfMinRoute=" + s_ConfMinRoute)
            writeStream.WriteLine("ConfMinOnUs=" + s_ConfMinOnUs)
            writeStream.WriteLine("ConfMinAmount=" + s_ConfMinAmount)
            writeStream.WriteLine("MinMicrConfidence=" + s_MinMicrConfidence)
            writeStream.WriteLine("MinRCCThreshold=" + s_MinRCCThreshold)

            writeStream.WriteLine("DepositSlipAsPCSize=" + s_DepositSlipAsPCSize)

            writeStream.WriteLine("TestAllItems=" + s_TestAllItems)
            writeStream.WriteLine("TestMicrUpsideDown=" + s_TestMicrUpsideDown)

            writeStream.WriteLine("OpValidEOFB=" + s_OpValidEOFB)
            writeStream.WriteLine("OpCompG4=" + s_OpCompG4)
            writeStream.WriteLine("OpCompSize=" + s_OpCompSize)
            writeStream.WriteLine("OpDimensions=" + s_OpDimensions)
            writeStream.WriteLine("OpDecompression=" + s_OpDecompression)

            writeStream.WriteLine("OpDarkness=" + s_OpDarkness)
            writeStream.WriteLine("OpSpotNoise=" + s_OpSpotNoise)
            writeStream.WriteLine("OpImageSkew=" + s_OpImageSkew)
            writeStream.WriteLine("OpCorners=" + s_OpCorners)
            writeStream.WriteLine("OpMICRMismatch=" + s_OpMICRMismatch)
            ' The key is spelled "OpIRDMICRMismatch" even though the field is s_OpIRDMicrMismatch.
            ' The loader compares against this same spelling, so the two must be changed together.
            writeStream.WriteLine("OpIRDMICRMismatch=" + s_OpIRDMicrMismatch)

            writeStream.WriteLine("OpResolution=" + s_OpResolution)
            writeStream.WriteLine("OpBW=" + s_OpBW)
            writeStream.WriteLine("OpMissingImage=" + s_OpMissingImage)

            writeStream.WriteLine("OpNotTIFF=" + s_OpNotTIFF)
            writeStream.WriteLine("OpWrongDataType=" + s_OpWrongDataType)

            writeStream.WriteLine("OpDataMismatch=" + s_OpDataMismatch)
            writeStream.WriteLine("OpOrientation=" + s_OpOrientation)
            writeStream.WriteLine("OpMultipleStrips=" + s_OpMultipleStrips)
            writeStream.WriteLine("OpX937Format=" + s_OpX937Format)
            writeStream.WriteLine("OpRes200dpi=" + s_OpRes200dpi)
            writeStream.WriteLine("OpFillOrder=" + s_OpFillOrder)

            writeStream.WriteLine("OpPhotoInterp=" + s_OpPhotoInterp)
            writeStream.WriteLine("OpEndianDir=" + s_OpEndianDir)
            writeStream.WriteLine("OpMissingTags=" + s_OpMissingTags)
            writeStream.WriteLine("OPTIFFOptions=" + s_OPTIFFOptions)
            writeStream.WriteLine("OpSubFile=" + s_OpSubFile)
            writeStream.WriteLine("OpPrivateTags=" + s_OpPrivateTags)
            writeStream.WriteLine("OpPrintReady=" + s_OpPrintReady)

            writeStream.WriteLine("OpBalance=" + s_OpBalance)
            writeStream.WriteLine("OpType=" + s_OpType)
            writeStream.WriteLine("OpBadChars=" + s_OpBadChars)

            writeStream.WriteLine("T_TIFFCorrectorSource=" + s_T_TIFFCorrectorSource)
            writeStream.WriteLine("T_TIFFCorrectorDest=" + s_T_TIFFCorrectorDest)

            writeStream.WriteLine("C_AnalyzerICLFormat=" + s_C_AnalyzerICLFormat)
            writeStream.WriteLine("CB_OpenAnalysis=" + s_CB_OpenAnalysis)

            writeStream.WriteLine("X9Viewer=" + s_X9Viewer)
            writeStream.WriteLine("XMLViewer=" + s_XMLViewer)
            writeStream.WriteLine("txtViewer=" + s_txtViewer)

            ' Writes keys InputFileName0 through InputFileName4 using the index as a suffix. Slot
            ' 0 is overwritten from FileName on the next load.
            For i = 0 To MAXINPUTFILENAMESINDEX
                writeStream.WriteLine("InputFileName" + CStr(i) + "=" + s_InputFilenames(i))
            Next i

            ' Closing the writer flushes the buffered lines and also closes fileStream, so the
            ' second Close does nothing further.
            writeStream.Close()
            fileStream.Close()
        Catch exFile As FileNotFoundException
            CloseWriterQuietly(writeStream, fileStream)
            Return False
        Catch exIO As IOException
            CloseWriterQuietly(writeStream, fileStream)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Resets every field to its starting values, looks up the X9 viewer in the registry, and then
    ''' reads the settings file over those values. It also pushes the log, working-directory and
    ''' results-directory settings into the globals. A key absent from the file keeps the value
    ''' assigned here.
    ''' </summary>
    Public Function F_LoadSettings() As Boolean
        Dim key As RegistryKey = Nothing
        Dim realvalue As String = ""
        Dim splitParts() As String

        Dim filelen As Integer
        Dim ax9settingsfilename As String

        '	4- Editing Tab 

        s_LogFile = "qlog.txt"
        ' These starting values apply only where the file lacks a key. For some numeric fields
        ' they differ from the fallback F_LoadSettingsFile uses when a key is present but empty.
        s_LogEnable = "Yes"
        s_FileName = ""
        s_InputFilenames(0) = ""
        s_InputFilenames(1) = ""
        s_InputFilenames(2) = ""
        s_InputFilenames(3) = ""
        s_InputFilenames(4) = ""
        s_AuxFileName = ""
        s_WorkingDirectory = ""
        s_ResultsDirectory = ""
        s_DestinationFile = ""
        s_SourceConvertToUCD = ""
        s_DestinationConvertToUCD = ""
        s_DestinationCorrectMicrFile = ""

        s_ReportFile = ""
        s_PickFile = ""
        s_AnalysisFile = ""

        s_ReturnCodeData = ""
        ' The record version fields start at "1", the same value as their empty-value fallback.
        s_SourceRec61Version = "1"
        s_DestRec61Version = "1"
        s_SourceRec68Version = "1"
        s_DestRec68Version = "1"

        s_Encoding = "EBCDIC"
        s_ByteOrder = "Intel"
        s_OpTypeEncoding = "EBCDIC"
        s_OpTypeByteOrder = "Intel"
        s_TIFFByteOrder = "Intel"
        s_ConvertImages = "Yes"
        s_ConvertNonABAtoCredit = "No"
        s_RepairImages = "No"
        s_TIFFCorrectRepairImages = "No"
        s_TIFFCorrectSingleFile = "Yes"
        s_RepairMaxImageSize = "140000"
        s_RepairThreshold = "6"

        ' With the key missing, DimMinWidth stays 4.2 and CompMinFrontSize stays 414. With the key
        ' saved empty, the fallbacks make them 5.5 and 500, the values F_SetDefaultSettings uses.
        s_DimMinWidth = "4.2"
        s_DimMaxWidth = "9.40"
        s_DimMinHeight = "2.28"
        s_DimMaxHeight = "4.52"
        s_PCDimMinWidth = "4.2"
        s_PCDimMaxWidth = "6.25"
        s_PCDimMinHeight = "2.28"
        s_PCDimMaxHeight = "4.52"
        s_DimMaxHeightDelta = ".60"
        s_DimMaxWidthDelta = ".50"

        s_CompMinFrontSize = "414"
        s_CompMaxFrontSize = "130000"
        s_CompMinBackSize = "414"
        s_CompMaxBackSize = "100000"

        s_DarkMinFront = "2.1"
        s_DarkMaxFront = "39.0"
        s_DarkMinBack = "0.0"
        s_DarkMaxBack = "39.0"

        s_FrontSkew = "10.0"
        s_BackSkew = "10.0"

        s_FTCUpperLeft = "1.0"
        s_FTCLowerLeft = "1.0"
        s_FTCUpperRight = "1.0"
        s_FTCLowerRight = "1.0"
        s_BTCUpperLeft = "1.0"
        s_BTCLowerLeft = "1.0"
        s_BTCUpperRight = "1.0"
        s_BTCLowerRight = "1.0"

        s_FrontSpotWidth = "3"
        s_FrontSpotHeight = "3"
        s_FrontSpotDensity = "500"

        s_BackSpotWidth = "3"
        s_BackSpotHeight = "3"
        s_BackSpotDensity = "500"

        s_ConfMinAuxOnUs = "94.0"
        s_ConfMinRoute = "94.0"
        s_ConfMinOnUs = "94.0"
        s_ConfMinAmount = "0.0"
        s_MinMicrConfidence = "80.0"
        s_MinRCCThreshold = "100.0"

        s_DepositSlipAsPCSize = "Yes"
        s_TestAllItems = "No"
        s_TestMicrUpsideDown = "No"
        s_OpValidEOFB = "Yes"
        s_OpCompG4 = "Yes"
        s_OpCompSize = "Yes"
        s_OpDimensions = "Yes"
        s_OpDecompression = "No"

        s_OpDarkness = "No"
        s_OpSpotNoise = "No"
        s_OpImageSkew = "No"
        s_OpCorners = "No"
        s_OpMICRMismatch = "No"
        s_OpIRDMicrMismatch = "No"

        s_OpResolution = "Yes"
        s_OpBW = "Yes"
        s_OpMissingImage = "Yes"

        s_OpNotTIFF = "Yes"
        s_OpWrongDataType = "Yes"

        s_OpDataMismatch = "Yes"
        s_OpOrientation = "Yes"
        s_OpMultipleStrips = "Yes"
        s_OpX937Format = "Yes"

        s_OpRes200dpi = "Yes"
        s_OpFillOrder = "Yes"

        s_OpPhotoInterp = "Yes"
        s_OpEndianDir = "Yes"
        s_OpMissingTags = "Yes"
        s_OPTIFFOptions = "Yes"
        s_OpSubFile = "Yes"
        s_OpPrivateTags = "No"
        s_OpPrintReady = "No"

        s_OpBalance = "No"
        s_OpType = "No"
        s_OpBadChars = "No"

        s_T_TIFFCorrectorSource = ""
        s_T_TIFFCorrectorDest = ""

        ' The analyzer format and open-analysis switch get no fallback after loading, so these
        ' starting values hold only when the keys are absent.
        s_C_AnalyzerICLFormat = "UCD 187"
        s_CB_OpenAnalysis = "No"

        ' IntPtr.Size is 8 in a 64-bit process, which picks the Program Files path. Otherwise the
        ' process's own Program Files folder is used.
        If (IntPtr.Size = 8) Then
            s_X9Viewer = "c:\Program Files\MelsaRia\x9viewer\x9viewer.exe"
        Else
            s_X9Viewer = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\MelsaRia\x9viewer\x9viewer.exe"
        End If


        ' The XML and text viewers start from fixed paths. A file value replaces them, and an
        ' empty file value restores them.
        s_XMLViewer = "c:\program files\Internet Explorer\iexplore.exe"
        s_txtViewer = "notepad.exe"

        Try
            ' Opens the shell open-command key of the file association read-only. An exception, or
            ' a key that does not exist, leaves key as Nothing, and the default path chosen above
            ' stands.
            key = Registry.ClassesRoot.OpenSubKey("X9.37 Image Files\shell\open\command\", False)
        Catch ex As Exception

        End Try

        ' Repeats the IntPtr.Size choice made just above, so a failed lookup ends with the same
        ' path.
        If key Is Nothing Then
            If (IntPtr.Size = 8) Then
                s_X9Viewer = "c:\Program Files\MelsaRia\x9viewer\x9viewer.exe"
            Else
                s_X9Viewer = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\MelsaRia\x9viewer\x9viewer.exe"
            End If

        Else
            Try
                ' Reads the key's default, unnamed value. A missing value becomes an empty string
                ' through CStr, and an exception leaves realvalue at its initial empty string.
                realvalue = CStr(key.GetValue(""))
            Catch ex As Exception

            End Try

            ' Splitting on the double-quote character turns a command such as
            ' "C:\Tools\viewer.exe" "%1" into "", "C:\Tools\viewer.exe", " ", "%1" and "", so
            ' element 1 is the quoted program path. An unquoted command gives a single element,
            ' and the default path is kept.
            splitParts = Split(realvalue, """")

            If splitParts.Length > 1 Then
                s_X9Viewer = splitParts(1)   'This should be the default X9 Viewer path
            End If
            ' The key is closed only on this branch, where it is known to be non-Nothing.
            key.Close()

        End If

        ' The log settings are pushed into the globals from the starting values before the file is
        ' read, so logging during the load uses them. They are pushed again after loading.
        VBG.g_LogFile = s_LogFile

        ' Only the exact text "No" disables logging; "no", an empty string or any other value
        ' leaves it enabled.
        If s_LogEnable = "No" Then
            VBG.g_LogEnable = False
        Else
            VBG.g_LogEnable = True
        End If


        ' Resolves the same path F_SaveSettings uses, so a save followed by a load reads back the
        ' same file. Unlike the save, this does not change the current directory.
        If Not VBG.g_AlternateINI.Equals("") Then
            ax9settingsfilename = VBG.g_AlternateINI
        Else
            filelen = Len(VBG.g_originalDir)
            If VBG.g_originalDir(filelen - 1) = "\" Then
                ax9settingsfilename = VBG.g_originalDir + "X9Qualifier.ini"
            Else
                ax9settingsfilename = VBG.g_originalDir + "\X9Qualifier.ini"
            End If
        End If

        ' This stays 1 only if F_LoadSettingsFile reads no line at all, meaning the file is
        ' missing, unopenable, or empty.
        VBG.g_defaultSettings = 1
        ' The Boolean result is ignored, so a missing or unopenable file just leaves the starting
        ' values above in place.
        F_LoadSettingsFile(ax9settingsfilename)

        ' An empty directory setting leaves the globals' working or results directory as it was.
        If Not s_WorkingDirectory = "" Then
            VBG.g_ax9workingDir = s_WorkingDirectory
        End If

        If Not s_ResultsDirectory = "" Then
            VBG.g_ax9resultsDir = s_ResultsDirectory
        End If
        VBG.g_LogFile = s_LogFile

        If s_LogEnable = "No" Then
            VBG.g_LogEnable = False
        Else
            VBG.g_LogEnable = True
        End If

        ' Always returns True. Whether a file was actually read shows only in
        ' VBG.g_defaultSettings.
        Return True

    End Function

    ''' <summary>
    ''' Reads "Key=value" lines from the given file and assigns each value to the field whose key
    ''' matches. It then restores fallbacks for a set of fields left empty. It returns False when
    ''' the file does not exist or cannot be opened, and True otherwise. Fields with no line in the
    ''' file keep whatever value they held before the call.
    ''' </summary>
    Public Function F_LoadSettingsFile(ByVal strLoadFilename As String) As Boolean
        Dim str_Axstring As String
        Dim str_AxType As String
        Dim str_AxValue As String
        Dim ax9settingsfilename As String

        Dim lpSS As Integer = 0

        Dim fileStream As FileStream = Nothing
        Dim readStream As StreamReader = Nothing

        ax9settingsfilename = strLoadFilename

        ' Set before any check, so a missing or unopenable file reports default settings; the read
        ' loop clears it when it gets a line.
        VBG.g_defaultSettings = 1
        Dim fi As New FileInfo(ax9settingsfilename)

        ' Returning here happens before any field is changed, so s_InputFilenames(0) is not copied
        ' from s_FileName either.
        If (fi.Exists = False) Then
            Return False
        End If

        Try
            fileStream = New FileStream(ax9settingsfilename, FileMode.Open, FileAccess.Read)
            readStream = New StreamReader(fileStream)

        Catch ex As FileNotFoundException
            str_Axstring = "File Not Found:" + ax9settingsfilename
            Return False
        Catch ex1 As NullReferenceException
            Return False
        Catch e As IOException
            Return False
        End Try


        ' lpSS is the loop's stop flag. It is set to 1 at end of file or when ReadLine throws, and
        ' both paths also leave through Exit While.
        While lpSS <> 1
            Try
                ' An exception from ReadLine ends the loop as if the end of the file had been
                ' reached. Lines already read keep their values, and the fallbacks still run.
                str_Axstring = readStream.ReadLine
            Catch
                str_Axstring = ""
                lpSS = 1
                Exit While
            End Try
            ' ReadLine returns Nothing only at end of file. A blank line is read like any other
            ' line, matches no key below, and is skipped. F_SaveSettingsFile never writes a
            ' blank line, because every line it writes starts with a key and "=".
            If str_Axstring Is Nothing Then
                str_Axstring = ""
                lpSS = 1
                Exit While
            End If
            ' F_GetValue throws on an empty line, and its Catch turns that into an empty value.
            ' With an empty key, such a line matches no branch.
            Try
                str_AxType = F_GetType(str_Axstring)
            Catch
                str_AxType = ""
            End Try
            Try
                str_AxValue = F_GetValue(str_Axstring)
            Catch
                str_AxValue = ""
            End Try
            ' Any line that is read, even one with an unknown key, marks the settings as loaded
            ' from a file.
            VBG.g_defaultSettings = 0
            ' Keys are matched by exact string comparison against the names F_SaveSettingsFile
            ' writes. An unknown key is ignored, and a key appearing twice keeps its last value.
            If (str_AxType = "LogFile") Then
                s_LogFile = str_AxValue
            ElseIf (str_AxType = "LogEnable") Then
                s_LogEnable = str_AxValue
                '	4- Editing Tab
            ElseIf (str_AxType = "FileName") Then
                s_FileName = str_AxValue
            ElseIf (str_AxType = "InputFileName0") Then
                s_InputFilenames(0) = str_AxValue
            ElseIf (str_AxType = "InputFileName1") Then
                s_InputFilenames(1) = str_AxValue
            ElseIf (str_AxType = "InputFileName2") Then
                s_InputFilenames(2) = str_AxValue
            ElseIf (str_AxType = "InputFileName3") Then
                s_InputFilenames(3) = str_AxValue
            ElseIf (str_AxType = "InputFileName4") Then
                s_InputFilenames(4) = str_AxValue
            ElseIf (str_AxType = "DestinationFile") Then
                s_DestinationFile = str_AxValue
            ElseIf (str_AxType = "DestinationConvertToUCD") Then
                s_DestinationConvertToUCD = str_AxValue
            ElseIf (str_AxType = "DestinationCorrectMicrFile") Then
                s_DestinationCorrectMicrFile = str_AxValue
            ElseIf (str_AxType = "SourceConvertToUCD") Then
                s_SourceConvertToUCD = str_AxValue
            ElseIf (str_AxType = "AuxFileName") Then
                s_AuxFileName = str_AxValue
            ElseIf (str_AxType = "WorkingDirectory") Then
                s_WorkingDirectory = str_AxValue
            ElseIf (str_AxType = "ResultsDirectory") Then
                s_ResultsDirectory = str_AxValue

            ElseIf (str_AxType = "ReportFile") Then
                s_ReportFile = str_AxValue
            ElseIf (str_AxType = "PickFile") Then
                s_PickFile = str_AxValue
            ElseIf (str_AxType = "AnalysisFile") Then
                s_AnalysisFile = str_AxValue


            ElseIf (str_AxType = "ReturnCodeData") Then
                s_ReturnCodeData = str_AxValue
            ElseIf (str_AxType = "SourceRec61Version") Then
                s_SourceRec61Version = str_AxValue
            ElseIf (str_AxType = "DestRec61Version") Then
                s_DestRec61Version = str_AxValue
            ElseIf (str_AxType = "SourceRec68Version") Then
                s_SourceRec68Version = str_AxValue
            ElseIf (str_AxType = "DestRec68Version") Then
                s_DestRec68Version = str_AxValue

            ElseIf (str_AxType = "Encoding") Then
                s_Encoding = str_AxValue
            ElseIf (str_AxType = "ByteOrder") Then
                s_ByteOrder = str_AxValue

            ElseIf (str_AxType = "OpTypeEncoding") Then
                s_OpTypeEncoding = str_AxValue
            ElseIf (str_AxType = "OpTypeByteOrder") Then
                s_OpTypeByteOrder = str_AxValue

            ElseIf (str_AxType = "TIFFByteOrder") Then
                s_TIFFByteOrder = str_AxValue

            ElseIf (str_AxType = "ConvertImages") Then
                s_ConvertImages = str_AxValue
            ElseIf (str_AxType = "ConvertNonABAtoCredit") Then
                s_ConvertNonABAtoCredit = str_AxValue
            ElseIf (str_AxType = "RepairImages") Then
                s_RepairImages = str_AxValue
            ElseIf (str_AxType = "TIFFCorrectRepairImages") Then
                s_TIFFCorrectRepairImages = str_AxValue
            ElseIf (str_AxType = "TIFFCorrectSingleFile") Then
                s_TIFFCorrectSingleFile = str_AxValue
            ElseIf (str_AxType = "RepairMaxImageSize") Then
                s_RepairMaxImageSize = str_AxValue
            ElseIf (str_AxType = "RepairThreshold") Then
                s_RepairThreshold = str_AxValue

            ElseIf (str_AxType = "DimMinWidth") Then
                s_DimMinWidth = str_AxValue
            ElseIf (str_AxType = "DimMaxWidth") Then
                s_DimMaxWidth = str_AxValue
            ElseIf (str_AxType = "DimMinHeight") Then
                s_DimMinHeight = str_AxValue
            ElseIf (str_AxType = "DimMaxHeight") Then
                s_DimMaxHeight = str_AxValue
            ElseIf (str_AxType = "PCDimMinWidth") Then
                s_PCDimMinWidth = str_AxValue
            ElseIf (str_AxType = "PCDimMaxWidth") Then
                s_PCDimMaxWidth = str_AxValue
            ElseIf (str_AxType = "PCDimMinHeight") Then
                s_PCDimMinHeight = str_AxValue
            ElseIf (str_AxType = "PCDimMaxHeight") Then
                s_PCDimMaxHeight = str_AxValue
            ElseIf (str_AxType = "DimMaxHeightDelta") Then
                s_DimMaxHeightDelta = str_AxValue
            ElseIf (str_AxType = "DimMaxWidthDelta") Then
                s_DimMaxWidthDelta = str_AxValue

            ElseIf (str_AxType = "CompMinFrontSize") Then
                s_CompMinFrontSize = str_AxValue
            ElseIf (str_AxType = "CompMaxFrontSize") Then
                s_CompMaxFrontSize = str_AxValue
            ElseIf (str_AxType = "CompMinBackSize") Then
                s_CompMinBackSize = str_AxValue
            ElseIf (str_AxType = "CompMaxBackSize") Then
                s_CompMaxBackSize = str_AxValue

            ElseIf (str_AxType = "DarkMinFront") Then
                s_DarkMinFront = str_AxValue
            ElseIf (str_AxType = "DarkMaxFront") Then
                s_DarkMaxFront = str_AxValue
            ElseIf (str_AxType = "DarkMinBack") Then
                s_DarkMinBack = str_AxValue
            ElseIf (str_AxType = "DarkMaxBack") Then
                s_DarkMaxBack = str_AxValue

            ElseIf (str_AxType = "FrontSkew") Then
                s_FrontSkew = str_AxValue
            ElseIf (str_AxType = "BackSkew") Then
                s_BackSkew = str_AxValue

            ElseIf (str_AxType = "FTCUpperLeft") Then
                s_FTCUpperLeft = str_AxValue
            ElseIf (str_AxType = "FTCLowerLeft") Then
                s_FTCLowerLeft = str_AxValue
            ElseIf (str_AxType = "FTCUpperRight") Then
                s_FTCUpperRight = str_AxValue
            ElseIf (str_AxType = "FTCLowerRight") Then
                s_FTCLowerRight = str_AxValue
            ElseIf (str_AxType = "BTCUpperLeft") Then
                s_BTCUpperLeft = str_AxValue
            ElseIf (str_AxType = "BTCLowerLeft") Then
                s_BTCLowerLeft = str_AxValue
            ElseIf (str_AxType = "BTCUpperRight") Then
                s_BTCUpperRight = str_AxValue
            ElseIf (str_AxType = "BTCLowerRight") Then
                s_BTCLowerRight = str_AxValue

            ElseIf (str_AxType = "FrontSpotWidth") Then
                s_FrontSpotWidth = str_AxValue
            ElseIf (str_AxType = "FrontSpotHeight") Then
                s_FrontSpotHeight = str_AxValue
            ElseIf (str_AxType = "FrontSpotDensity") Then
                s_FrontSpotDensity = str_AxValue
            ElseIf (str_AxType = "BackSpotWidth") Then
                s_BackSpotWidth = str_AxValue
            ElseIf (str_AxType = "BackSpotHeight") Then
                s_BackSpotHeight = str_AxValue
            ElseIf (str_AxType = "BackSpotDensity") Then
                s_BackSpotDensity = str_AxValue

            ElseIf (str_AxType = "ConfMinAuxOnUs") Then
                s_ConfMinAuxOnUs = str_AxValue
            ElseIf (str_AxType = "ConfMinRoute") Then
                s_ConfMinRoute = str_AxValue
            ElseIf (str_AxType = "ConfMinOnUs") Then
                s_ConfMinOnUs = str_AxValue
            ElseIf (str_AxType = "ConfMinAmount") Then
                s_ConfMinAmount = str_AxValue
            ElseIf (str_AxType = "MinMicrConfidence") Then
                s_MinMicrConfidence = str_AxValue
            ElseIf (str_AxType = "MinRCCThreshold") Then
                s_MinRCCThreshold = str_AxValue

            ElseIf (str_AxType = "DepositSlipAsPCSize") Then
                s_DepositSlipAsPCSize = str_AxValue
            ElseIf (str_AxType = "TestAllItems") Then
                s_TestAllItems = str_AxValue
            ElseIf (str_AxType = "TestMicrUpsideDown") Then
                s_TestMicrUpsideDown = str_AxValue
            ElseIf (str_AxType = "OpValidEOFB") Then
                s_OpValidEOFB = str_AxValue
            ElseIf (str_AxType = "OpCompG4") Then
                s_OpCompG4 = str_AxValue
            ElseIf (str_AxType = "OpCompSize") Then
                s_OpCompSize = str_AxValue
            ElseIf (str_AxType = "OpDimensions") Then
                s_OpDimensions = str_AxValue
            ElseIf (str_AxType = "OpDecompression") Then
                s_OpDecompression = str_AxValue

            ElseIf (str_AxType = "OpDarkness") Then
                s_OpDarkness = str_AxValue
            ElseIf (str_AxType = "OpSpotNoise") Then
                s_OpSpotNoise = str_AxValue
            ElseIf (str_AxType = "OpImageSkew") Then
                s_OpImageSkew = str_AxValue
            ElseIf (str_AxType = "OpCorners") Then
                s_OpCorners = str_AxValue
            ElseIf (str_AxType = "OpMICRMismatch") Then
                s_OpMICRMismatch = str_AxValue
            ElseIf (str_AxType = "OpIRDMICRMismatch") Then
                s_OpIRDMicrMismatch = str_AxValue

            ElseIf (str_AxType = "OpResolution") Then
                s_OpResolution = str_AxValue
            ElseIf (str_AxType = "OpBW") Then
                s_OpBW = str_AxValue
            ElseIf (str_AxType = "OpMissingImage") Then
                s_OpMissingImage = str_AxValue

            ElseIf (str_AxType = "OpNotTIFF") Then
                s_OpNotTIFF = str_AxValue
            ElseIf (str_AxType = "OpWrongDataType") Then
                s_OpWrongDataType = str_AxValue

            ElseIf (str_AxType = "OpDataMismatch") Then
                s_OpDataMismatch = str_AxValue
            ElseIf (str_AxType = "OpOrientation") Then
                s_OpOrientation = str_AxValue
            ElseIf (str_AxType = "OpMultipleStrips") Then
                s_OpMultipleStrips = str_AxValue
            ElseIf (str_AxType = "OpX937Format") Then
                s_OpX937Format = str_AxValue

            ElseIf (str_AxType = "OpRes200dpi") Then
                s_OpRes200dpi = str_AxValue
            ElseIf (str_AxType = "OpFillOrder") Then
                s_OpFillOrder = str_AxValue

            ElseIf (str_AxType = "OpPhotoInterp") Then
                s_OpPhotoInterp = str_AxValue
            ElseIf (str_AxType = "OpEndianDir") Then
                s_OpEndianDir = str_AxValue
            ElseIf (str_AxType = "OpMissingTags") Then
                s_OpMissingTags = str_AxValue
            ElseIf (str_AxType = "OPTIFFOptions") Then
                s_OPTIFFOptions = str_AxValue
            ElseIf (str_AxType = "OpSubFile") Then
                s_OpSubFile = str_AxValue
            ElseIf (str_AxType = "OpPrivateTags") Then
                s_OpPrivateTags = str_AxValue
            ElseIf (str_AxType = "OpPrintReady") Then
                s_OpPrintReady = str_AxValue

            ElseIf (str_AxType = "OpBalance") Then
                s_OpBalance = str_AxValue
            ElseIf (str_AxType = "OpType") Then
                s_OpType = str_AxValue
            ElseIf (str_AxType = "OpBadChars") Then
                s_OpBadChars = str_AxValue

            ElseIf (str_AxType = "T_TIFFCorrectorSource") Then
                s_T_TIFFCorrectorSource = str_AxValue
            ElseIf (str_AxType = "T_TIFFCorrectorDest") Then
                s_T_TIFFCorrectorDest = str_AxValue

            ElseIf (str_AxType = "C_AnalyzerICLFormat") Then
                s_C_AnalyzerICLFormat = str_AxValue
            ElseIf (str_AxType = "CB_OpenAnalysis") Then
                s_CB_OpenAnalysis = str_AxValue

            ElseIf (str_AxType = "X9Viewer") Then
                s_X9Viewer = str_AxValue
            ElseIf (str_AxType = "XMLViewer") Then
                s_XMLViewer = str_AxValue
            ElseIf (str_AxType = "txtViewer") Then
                s_txtViewer = str_AxValue

            End If
        End While
        ' Reached only after the loop ends; closing the reader also closes fileStream.
        readStream.Close()
        fileStream.Close()

        ' InputFileName0 from the file is always replaced by FileName, so after every successful
        ' open the first input slot mirrors s_FileName.
        s_InputFilenames(0) = s_FileName

        ' The checks below restore a value only when the field is empty. That happens when the
        ' file holds the key with an empty value, or when the field was already empty before the
        ' call.
        If s_SourceRec61Version = "" Then
            s_SourceRec61Version = "1"
        End If

        If s_DestRec61Version = "" Then
            s_DestRec61Version = "1"
        End If

        If s_SourceRec68Version = "" Then
            s_SourceRec68Version = "1"
        End If

        If s_DestRec68Version = "" Then
            s_DestRec68Version = "1"
        End If

        If s_Encoding = "" Then
            s_Encoding = "EBCDIC"
        End If

        If s_ByteOrder = "" Then
            s_ByteOrder = "Intel"
        End If

        If s_OpTypeEncoding = "" Then
            s_OpTypeEncoding = "EBCDIC"
        End If

        If s_OpTypeByteOrder = "" Then
            s_OpTypeByteOrder = "Intel"
        End If

        If s_TIFFByteOrder = "" Then
            s_TIFFByteOrder = "Intel"
        End If

        If s_ConvertImages = "" Then
            s_ConvertImages = "Yes"
        End If

        If s_ConvertNonABAtoCredit = "" Then
            s_ConvertNonABAtoCredit = "No"
        End If

        If s_RepairImages = "" Then
            s_RepairImages = "No"
        End If

        If s_TIFFCorrectRepairImages = "" Then
            s_TIFFCorrectRepairImages = "No"
        End If

        If s_TIFFCorrectSingleFile = "" Then
            s_TIFFCorrectSingleFile = "Yes"
        End If

        If s_RepairMaxImageSize = "" Then
            s_RepairMaxImageSize = "140000"
        End If

        If s_RepairThreshold = "" Then
            s_RepairThreshold = "6"
        End If

        ' These dimension fallbacks equal the values F_SetDefaultSettings assigns, such as 5.5 and
        ' 9.0, not the starting values F_LoadSettings sets for absent keys.
        If s_DimMinWidth = "" Then
            s_DimMinWidth = "5.5"
        End If

        If s_DimMaxWidth = "" Then
            s_DimMaxWidth = "9.0"
        End If

        If s_DimMinHeight = "" Then
            s_DimMinHeight = "2.0"
        End If

        If s_DimMaxHeight = "" Then
            s_DimMaxHeight = "3.5"
        End If

        If s_PCDimMinWidth = "" Then
            s_PCDimMinWidth = "5.5"
        End If

        If s_PCDimMaxWidth = "" Then
            s_PCDimMaxWidth = "6.25"
        End If

        If s_PCDimMinHeight = "" Then
            s_PCDimMinHeight = "2.0"
        End If

        If s_PCDimMaxHeight = "" Then
            s_PCDimMaxHeight = "3.5"
        End If

        If s_DimMaxHeightDelta = "" Then
            s_DimMaxHeightDelta = ".60"
        End If

        If s_DimMaxWidthDelta = "" Then
            s_DimMaxWidthDelta = ".50"
        End If

        ' The compressed size fallbacks (500, 99000, 100, 10000) also follow F_SetDefaultSettings.
        ' F_LoadSettings starts the same fields at 414, 130000, 414 and 100000.
        If s_CompMinFrontSize = "" Then
            s_CompMinFrontSize = "500"
        End If

        If s_CompMaxFrontSize = "" Then
            s_CompMaxFrontSize = "99000"
        End If

        If s_CompMinBackSize = "" Then
            s_CompMinBackSize = "100"
        End If

        If s_CompMaxBackSize = "" Then
            s_CompMaxBackSize = "10000"
        End If

        If s_DarkMinFront = "" Then
            s_DarkMinFront = "2.1"
        End If

        If s_DarkMaxFront = "" Then
            s_DarkMaxFront = "39.0"
        End If

        If s_DarkMinBack = "" Then
            s_DarkMinBack = "0.0"
        End If

        If s_DarkMaxBack = "" Then
            s_DarkMaxBack = "39.0"
        End If

        If s_FrontSkew = "" Then
            s_FrontSkew = "10.0"
        End If

        If s_BackSkew = "" Then
            s_BackSkew = "10.0"
        End If

        If s_FTCUpperLeft = "" Then
            s_FTCUpperLeft = "1.0"
        End If

        If s_FTCLowerLeft = "" Then
            s_FTCLowerLeft = "1.0"
        End If

        If s_FTCUpperRight = "" Then
            s_FTCUpperRight = "1.0"
        End If

        If s_FTCLowerRight = "" Then
            s_FTCLowerRight = "1.0"
        End If

        If s_BTCUpperLeft = "" Then
            s_BTCUpperLeft = "1.0"
        End If

        If s_BTCLowerLeft = "" Then
            s_BTCLowerLeft = "1.0"
        End If

        If s_BTCUpperRight = "" Then
            s_BTCUpperRight = "1.0"
        End If

        If s_BTCLowerRight = "" Then
            s_BTCLowerRight = "1.0"
        End If

        If s_FrontSpotWidth = "" Then
            s_FrontSpotWidth = "3"
        End If

        If s_FrontSpotHeight = "" Then
            s_FrontSpotHeight = "3"
        End If

        If s_FrontSpotDensity = "" Then
            s_FrontSpotDensity = "500"
        End If

        If s_BackSpotWidth = "" Then
            s_BackSpotWidth = "3"
        End If

        If s_BackSpotHeight = "" Then
            s_BackSpotHeight = "3"
        End If

        If s_BackSpotDensity = "" Then
            s_BackSpotDensity = "500"
        End If

        If s_ConfMinAuxOnUs = "" Then
            s_ConfMinAuxOnUs = "94.0"
        End If

        If s_ConfMinRoute = "" Then
            s_ConfMinRoute = "94.0"
        End If

        If s_ConfMinOnUs = "" Then
            s_ConfMinOnUs = "94.0"
        End If

        If s_ConfMinAmount = "" Then
            s_ConfMinAmount = "0.0"
        End If

        If s_MinMicrConfidence = "" Then
            s_MinMicrConfidence = "80.0"
        End If

        If s_MinRCCThreshold = "" Then
            s_MinRCCThreshold = "100.0"
        End If

        If s_OpTypeEncoding = "" Then
            s_OpTypeEncoding = "EBCDIC"
        End If

        If s_OpTypeByteOrder = "" Then
            s_OpTypeByteOrder = "Intel"
        End If

        ' Uses the same IntPtr.Size rule as F_LoadSettings. An X9Viewer key saved empty therefore
        ' yields this default, not any registry path found earlier in F_LoadSettings.
        If s_X9Viewer = "" Then
            If (IntPtr.Size = 8) Then
                s_X9Viewer = "c:\Program Files\MelsaRia\x9viewer\x9viewer.exe"
            Else
                s_X9Viewer = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\MelsaRia\x9viewer\x9viewer.exe"
            End If

        End If

        If s_XMLViewer = "" Then
            s_XMLViewer = "c:\program files\Internet Explorer\iexplore.exe"
        End If

        If s_txtViewer = "" Then
            s_txtViewer = "notepad.exe"
        End If

        ' Returns True whenever the file was opened, even if reading stopped early or no key
        ' matched.
        Return True

    End Function

    ''' <summary>
    ''' Resets every setting in memory to its default and pushes the log settings into the globals.
    ''' It reads no registry key and touches no file, so a caller must save afterwards to persist
    ''' the reset. Unlike F_LoadSettings, LogFile becomes the absolute path c:\qlog.txt, and the X9
    ''' viewer path comes only from the IntPtr.Size rule.
    ''' </summary>
    Public Function F_SetDefaultSettings() As Boolean

        '	4- Editing Tab 

        s_LogFile = "c:\qlog.txt"
        s_LogEnable = "Yes"
        s_FileName = ""
        s_InputFilenames(0) = ""
        s_InputFilenames(1) = ""
        s_InputFilenames(2) = ""
        s_InputFilenames(3) = ""
        s_InputFilenames(4) = ""
        s_AuxFileName = ""
        s_WorkingDirectory = ""
        s_ResultsDirectory = ""
        s_DestinationFile = ""
        s_SourceConvertToUCD = ""
        s_DestinationConvertToUCD = ""
        s_DestinationCorrectMicrFile = ""

        s_ReportFile = ""
        s_PickFile = ""
        s_AnalysisFile = ""

        s_ReturnCodeData = ""
        s_SourceRec61Version = "1"
        s_DestRec61Version = "1"
        s_SourceRec68Version = "1"
        s_DestRec68Version = "1"

        s_Encoding = "EBCDIC"
        s_ByteOrder = "Intel"
        s_OpTypeEncoding = "EBCDIC"
        s_OpTypeByteOrder = "Intel"
        s_TIFFByteOrder = "Intel"
        s_ConvertImages = "Yes"
        s_ConvertNonABAtoCredit = "No"
        s_RepairImages = "No"
        s_TIFFCorrectRepairImages = "No"
        s_TIFFCorrectSingleFile = "Yes"
        s_RepairMaxImageSize = "140000"
        s_RepairThreshold = "6"

        ' These dimension and compressed size defaults equal the empty-value fallbacks in
        ' F_LoadSettingsFile, not the starting values in F_LoadSettings.
        s_DimMinWidth = "5.5"
        s_DimMaxWidth = "9.0"
        s_DimMinHeight = "2.0"
        s_DimMaxHeight = "3.5"
        s_PCDimMinWidth = "5.5"
        s_PCDimMaxWidth = "6.25"
        s_PCDimMinHeight = "2.0"
        s_PCDimMaxHeight = "3.5"
        s_DimMaxHeightDelta = ".60"
        s_DimMaxWidthDelta = ".50"

        s_CompMinFrontSize = "500"
        s_CompMaxFrontSize = "99000"
        s_CompMinBackSize = "100"
        s_CompMaxBackSize = "10000"

        s_DarkMinFront = "2.1"
        s_DarkMaxFront = "39.0"
        s_DarkMinBack = "0.0"
        s_DarkMaxBack = "39.0"

        s_FrontSkew = "10.0"
        s_BackSkew = "10.0"

        s_FTCUpperLeft = "1.0"
        s_FTCLowerLeft = "1.0"
        s_FTCUpperRight = "1.0"
        s_FTCLowerRight = "1.0"
        s_BTCUpperLeft = "1.0"
        s_BTCLowerLeft = "1.0"
        s_BTCUpperRight = "1.0"
        s_BTCLowerRight = "1.0"

        s_FrontSpotWidth = "3"
        s_FrontSpotHeight = "3"
        s_FrontSpotDensity = "500"

        s_BackSpotWidth = "3"
        s_BackSpotHeight = "3"
        s_BackSpotDensity = "500"

        s_ConfMinAuxOnUs = "94.0"
        s_ConfMinRoute = "94.0"
        s_ConfMinOnUs = "94.0"
        s_ConfMinAmount = "0.0"
        s_MinMicrConfidence = "80.0"
        s_MinRCCThreshold = "100.0"

        ' The switch defaults match the starting values in F_LoadSettings, so the two reset paths
        ' agree on every Yes/No setting.
        s_DepositSlipAsPCSize = "Yes"
        s_TestAllItems = "No"
        s_TestMicrUpsideDown = "No"
        s_OpValidEOFB = "Yes"
        s_OpCompG4 = "Yes"
        s_OpCompSize = "Yes"
        s_OpDimensions = "Yes"
        s_OpDecompression = "No"

        s_OpDarkness = "No"
        s_OpSpotNoise = "No"
        s_OpImageSkew = "No"
        s_OpCorners = "No"
        s_OpMICRMismatch = "No"
        s_OpIRDMicrMismatch = "No"

        s_OpResolution = "Yes"
        s_OpBW = "Yes"
        s_OpMissingImage = "Yes"

        s_OpNotTIFF = "Yes"
        s_OpWrongDataType = "Yes"

        s_OpDataMismatch = "Yes"
        s_OpOrientation = "Yes"
        s_OpMultipleStrips = "Yes"
        s_OpX937Format = "Yes"

        s_OpRes200dpi = "Yes"
        s_OpFillOrder = "Yes"

        s_OpPhotoInterp = "Yes"
        s_OpEndianDir = "Yes"
        s_OpMissingTags = "Yes"
        s_OPTIFFOptions = "Yes"
        s_OpSubFile = "Yes"
        s_OpPrivateTags = "No"
        s_OpPrintReady = "No"

        s_OpBalance = "No"
        s_OpType = "No"
        s_OpBadChars = "No"

        s_T_TIFFCorrectorSource = ""
        s_T_TIFFCorrectorDest = ""

        s_C_AnalyzerICLFormat = "UCD 187"
        s_CB_OpenAnalysis = "No"

        s_OpTypeEncoding = "EBCDIC"
        s_OpTypeByteOrder = "Intel"

        ' No registry lookup happens here, so an association-based viewer path that F_LoadSettings
        ' found is replaced by the fixed default.
        If (IntPtr.Size = 8) Then
            s_X9Viewer = "c:\Program Files\MelsaRia\x9viewer\x9viewer.exe"
        Else
            s_X9Viewer = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\MelsaRia\x9viewer\x9viewer.exe"
        End If

        s_XMLViewer = "c:\program files\Internet Explorer\iexplore.exe"
        s_txtViewer = "notepad.exe"

        ' Both directories were cleared above, so these checks leave the globals' working and
        ' results directories unchanged. They only act if the assignments above give these fields
        ' a value.
        If Not s_WorkingDirectory = "" Then
            VBG.g_ax9workingDir = s_WorkingDirectory
        End If

        If Not s_ResultsDirectory = "" Then
            VBG.g_ax9resultsDir = s_ResultsDirectory
        End If
        ' Logging follows the reset at once: the log file becomes c:\qlog.txt and logging is
        ' enabled.
        VBG.g_LogFile = s_LogFile

        If s_LogEnable = "No" Then
            VBG.g_LogEnable = False
        Else
            VBG.g_LogEnable = True
        End If

        Return True

    End Function
End Class
