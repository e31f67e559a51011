/*
 * Reads a plain key=value settings file into a flat set of public string fields, one field per
 * recognised key, and then fills selected fields that are still empty with fixed fallback text.
 * F_LoadSettingsFile opens the file and reads it line by line. It splits each line at its first
 * '=' with F_GetType for the key and F_GetValue for the value. The key is matched case-sensitively
 * against a long else-if chain, so unknown keys, section headers and comment lines have no effect,
 * and a repeated key keeps the last value read. Every value stays a string: nothing is trimmed,
 * parsed or range-checked, and fallbacks are applied only once the file has been opened.
 */
using System;
using System.Text;
using System.IO;

namespace X9SQL.Service
{
    /// <summary>
    /// Has no access modifier, so the class is internal. An instance's fields are its whole state,
    /// and F_LoadSettingsFile writes straight into them without resetting any field first. Loading
    /// two files into one instance therefore layers them: keys in the second file overwrite values
    /// from the first, and keys missing from the second keep their earlier values. A fallback only
    /// replaces a field that is still empty at the end of a load, so a value set by an earlier load
    /// is not touched by a later fallback.
    /// </summary>
    class INIFileClass
    {
            /// <summary>
            /// Set from the LogFile key. This field and T_LogEnable are the only ones with a
            /// non-empty initializer and no post-load fallback. A file line reading exactly
            /// "LogFile=" therefore replaces the initial name with an empty string, and it stays
            /// empty after loading.
            /// </summary>
            public string T_LogFile = "demolog.txt";
            /// <summary>
            /// Set from the LogEnable key and stored exactly as written. "LogEnable=yes" keeps its
            /// lower case and "LogEnable= Yes" keeps its leading space, because nothing normalises
            /// or trims the text. An empty value is not replaced, since this field gets no
            /// post-load fallback.
            /// </summary>
            public string T_LogEnable = "Yes";
            /// <summary>
            /// No branch in F_LoadSettingsFile writes this field for any key. After a load it still
            /// holds whatever it held before the call, which on a new instance is its empty
            /// initializer.
            /// </summary>
            public string T_AlternateINI = "";
            /// <summary>
            /// Set from the FileName key, with no fallback, so it is empty when the key is absent.
            /// The value is everything after the first '=', so "FileName=a=b.x9" stores "a=b.x9"
            /// whole rather than stopping at the second '='.
            /// </summary>
            public string T_FileName = "";
            /// <summary>
            /// Set from the AuxFileName key, with no fallback. Spaces around the '=' are kept.
            /// "AuxFileName = x" splits into the key "AuxFileName " with a trailing space, which
            /// matches no branch, so the line is ignored and the field keeps its previous value.
            /// </summary>
            public string T_AuxFileName = "";
            /// <summary>
            /// Set from the WorkingDirectory key and stored verbatim. No directory separator is
            /// added, removed or checked, and the path is not tested for existence. An absent key
            /// leaves it empty because no fallback is defined for it.
            /// </summary>
            public string T_WorkingDirectory = "";
            /// <summary>
            /// Set from the ResultsDirectory key. It is handled exactly like T_WorkingDirectory:
            /// verbatim text, no existence check and no fallback, so it is empty unless the file
            /// supplies it or an earlier load into the same instance did.
            /// </summary>
            public string T_ResultsDirectory = "";
            /// <summary>
            /// Set from the DestinationFile key, with no fallback. If the key appears twice in the
            /// file, each occurrence overwrites the field, so the value on the later line is the
            /// one left after loading.
            /// </summary>
            public string T_DestinationFile = "";
            /// <summary>
            /// Set from the SourceConvertToUCD key, with no fallback. Whatever text follows the
            /// first '=' is stored, including an empty string for "SourceConvertToUCD=".
            /// </summary>
            public string T_SourceConvertToUCD = "";
            /// <summary>
            /// Set from the DestinationConvertToUCD key. It mirrors T_SourceConvertToUCD: it gets
            /// no fallback, and an absent or empty key leaves it empty.
            /// </summary>
            public string T_DestinationConvertToUCD = "";
            /// <summary>
            /// Set from the ReportFile key, with no fallback. Because ReadLine strips the line
            /// terminator but nothing strips trailing spaces, "ReportFile=out.txt " stores the name
            /// with its trailing space.
            /// </summary>
            public string T_ReportFile = "";
            /// <summary>
            /// Set from the PickFile key, with no fallback; empty when the key is missing.
            /// </summary>
            public string T_PickFile = "";
            /// <summary>
            /// Set from the AnalysisFile key, with no fallback; empty when the key is missing.
            /// </summary>
            public string T_AnalysisFile = "";
            /// <summary>
            /// Set from the ReturnCodeData key, with no fallback. The stored text is not
            /// interpreted or validated here.
            /// </summary>
            public string T_ReturnCodeData = "";
            /// <summary>
            /// Set from the SourceRec61Version key. If it is still empty after all lines are read,
            /// the fallback step sets it to "1". For example, "SourceRec61Version=" gives "" and
            /// then "1", while "SourceRec61Version= 2" keeps " 2", leading space included, because
            /// that value is not empty.
            /// </summary>
            public string T_SourceRec61Version = "";
            /// <summary>
            /// Set from the DestRec61Version key, and defaulted to "1" after loading when empty, in
            /// the same way as T_SourceRec61Version.
            /// </summary>
            public string T_DestRec61Version = "";
            /// <summary>
            /// Set from the Encoding key. If it is still empty after loading it becomes "EBCDIC". A
            /// value from the file is taken as-is, with no check that it names a known encoding, so
            /// "Encoding=ascii" is stored in lower case.
            /// </summary>
            public string T_Encoding = "";															
            /// <summary>
            /// Set from the ByteOrder key, and given a fixed fallback string when still empty after
            /// loading. Whitespace-only values count as non-empty and are kept.
            /// </summary>
            public string T_ByteOrder = "";
            /// <summary>
            /// Set from the OpTypeEncoding key. Unlike most fields whose names begin with "Op",
            /// this one gets a post-load fallback, "EBCDIC", when empty.
            /// </summary>
            public string T_OpTypeEncoding = "";
            /// <summary>
            /// Set from the OpTypeByteOrder key. Like T_OpTypeEncoding, it is one of the "Op"
            /// fields that receives a fallback after loading, the same byte-order string used for
            /// T_ByteOrder.
            /// </summary>
            public string T_OpTypeByteOrder = "";
            /// <summary>
            /// Set from the TIFFByteOrder key, and given the same fallback byte-order string as
            /// T_ByteOrder when empty after loading.
            /// </summary>
            public string T_TIFFByteOrder = "";
            /// <summary>
            /// Set from the ConvertImages key, falling back to "Yes" when empty. The text is not
            /// normalised, so "ConvertImages=Y" stores "Y" and is not turned into "Yes".
            /// </summary>
            public string T_ConvertImages = "";
            /// <summary>
            /// Set from the ConvertNonABAtoCredit key, falling back to "No" when empty after
            /// loading.
            /// </summary>
            public string T_ConvertNonABAtoCredit = "";
            /// <summary>
            /// Set from the RepairImages key, falling back to "No" when empty after loading.
            /// </summary>
            public string T_RepairImages = "";
            /// <summary>
            /// Set from the TIFFCorrectRepairImages key, falling back to "No" when empty after
            /// loading.
            /// </summary>
            public string T_TIFFCorrectRepairImages = "";
            /// <summary>
            /// Set from the TIFFCorrectSingleFile key. Its fallback is "Yes", unlike the
            /// neighbouring repair switches, which fall back to "No".
            /// </summary>
            public string T_TIFFCorrectSingleFile = "";
            /// <summary>
            /// Set from the RepairMaxImageSize key, falling back to the text "140000". The value
            /// stays a string and is never parsed here, so "RepairMaxImageSize=abc" is stored as
            /// "abc" without any error.
            /// </summary>
            public string T_RepairMaxImageSize = "";
            /// <summary>
            /// Set from the RepairThreshold key, falling back to "6" when empty after loading.
            /// </summary>
            public string T_RepairThreshold = "";
            /// <summary>
            /// Set from the DimMinWidth key, falling back to "5.5". A trace: "DimMinWidth=" gives
            /// an empty value during the read, and the fallback step then replaces it with "5.5".
            /// </summary>
            public string T_DimMinWidth = "";
            /// <summary>
            /// Set from the DimMaxWidth key, falling back to "9.0". Nothing checks that it is at
            /// least T_DimMinWidth.
            /// </summary>
            public string T_DimMaxWidth = "";
            /// <summary>
            /// Set from the DimMinHeight key, falling back to "2.0" when empty after loading.
            /// </summary>
            public string T_DimMinHeight = "";
            /// <summary>
            /// Set from the DimMaxHeight key, falling back to "3.5". Nothing here compares it with
            /// T_DimMinHeight.
            /// </summary>
            public string T_DimMaxHeight = "";
            /// <summary>
            /// Set from the PCDimMinWidth key, falling back to "5.5", the same text as
            /// T_DimMinWidth.
            /// </summary>
            public string T_PCDimMinWidth = "";
            /// <summary>
            /// Set from the PCDimMaxWidth key, falling back to "6.25", which differs from the "9.0"
            /// fallback of T_DimMaxWidth.
            /// </summary>
            public string T_PCDimMaxWidth = "";
            /// <summary>
            /// Set from the PCDimMinHeight key, falling back to "2.0".
            /// </summary>
            public string T_PCDimMinHeight = "";
            /// <summary>
            /// Set from the PCDimMaxHeight key, falling back to "3.5".
            /// </summary>
            public string T_PCDimMaxHeight = "";
            /// <summary>
            /// Set from the DimMaxHeightDelta key, falling back to ".60". Note the fallback has no
            /// leading zero, so it is the text ".60", not "0.60".
            /// </summary>
            public string T_DimMaxHeightDelta = "";
            /// <summary>
            /// Set from the DimMaxWidthDelta key, falling back to ".50", also without a leading
            /// zero.
            /// </summary>
            public string T_DimMaxWidthDelta = "";
            /// <summary>
            /// Set from the CompMinFrontSize key, falling back to "500" when empty after loading.
            /// </summary>
            public string T_CompMinFrontSize = "";
            /// <summary>
            /// Set from the CompMaxFrontSize key, falling back to "99000". No check ties it to
            /// T_CompMinFrontSize.
            /// </summary>
            public string T_CompMaxFrontSize = "";
            /// <summary>
            /// Set from the CompMinBackSize key, falling back to "100".
            /// </summary>
            public string T_CompMinBackSize = "";
            /// <summary>
            /// Set from the CompMaxBackSize key, falling back to "10000".
            /// </summary>
            public string T_CompMaxBackSize = "";
            /// <summary>
            /// Set from the DarkMinFront key, falling back to "2.1".
            /// </summary>
            public string T_DarkMinFront = "";
            /// <summary>
            /// Set from the DarkMaxFront key, falling back to "39.0".
            /// </summary>
            public string T_DarkMaxFront = "";
            /// <summary>
            /// Set from the DarkMinBack key, falling back to "0.0". Because the check is against
            /// "", an explicit "DarkMinBack=0" stays "0" and is not rewritten to "0.0".
            /// </summary>
            public string T_DarkMinBack = "";
            /// <summary>
            /// Set from the DarkMaxBack key, falling back to "39.0", the same text as
            /// T_DarkMaxFront.
            /// </summary>
            public string T_DarkMaxBack = "";
            /// <summary>
            /// Set from the ConfMinAuxOnUs key, falling back to "94.0".
            /// </summary>
            public string T_ConfMinAuxOnUs = "";
            /// <summary>
            /// Set from the ConfMinRoute key, falling back to "94.0".
            /// </summary>
            public string T_ConfMinRoute = "";
            /// <summary>
            /// Set from the ConfMinOnUs key, falling back to "94.0".
            /// </summary>
            public string T_ConfMinOnUs = "";
            /// <summary>
            /// Set from the ConfMinAmount key. Its fallback is "0.0", unlike the "94.0" used by the
            /// other three ConfMin fields.
            /// </summary>
            public string T_ConfMinAmount = "";
            /// <summary>
            /// Set from the MinMicrConfidence key, falling back to "80.0" when empty after loading.
            /// </summary>
            public string T_MinMicrConfidence = "";
            /// <summary>
            /// Set from the FrontSkew key, falling back to "10.0".
            /// </summary>
            public string T_FrontSkew = "";
            /// <summary>
            /// Set from the BackSkew key, falling back to "10.0".
            /// </summary>
            public string T_BackSkew = "";
            /// <summary>
            /// Set from the FTCUpperLeft key. This field and the other seven FTC and BTC corner
            /// fields all fall back to "1.0" when empty after loading.
            /// </summary>
            public string T_FTCUpperLeft = "";
            /// <summary>
            /// Set from the FTCLowerLeft key, falling back to "1.0".
            /// </summary>
            public string T_FTCLowerLeft = "";
            /// <summary>
            /// Set from the FTCUpperRight key, falling back to "1.0".
            /// </summary>
            public string T_FTCUpperRight = "";
            /// <summary>
            /// Set from the FTCLowerRight key, falling back to "1.0".
            /// </summary>
            public string T_FTCLowerRight = "";
            /// <summary>
            /// Set from the BTCUpperLeft key, falling back to "1.0".
            /// </summary>
            public string T_BTCUpperLeft = "";
            /// <summary>
            /// Set from the BTCLowerLeft key, falling back to "1.0".
            /// </summary>
            public string T_BTCLowerLeft = "";
            /// <summary>
            /// Set from the BTCUpperRight key, falling back to "1.0".
            /// </summary>
            public string T_BTCUpperRight = "";
            /// <summary>
            /// Set from the BTCLowerRight key, falling back to "1.0".
            /// </summary>
            public string T_BTCLowerRight = "";
            /// <summary>
            /// Set from the FrontSpotWidth key, falling back to "3". Its front and back width and
            /// height siblings share the same fallback.
            /// </summary>
            public string T_FrontSpotWidth = "";
            /// <summary>
            /// Set from the FrontSpotHeight key, falling back to "3".
            /// </summary>
            public string T_FrontSpotHeight = "";
            /// <summary>
            /// Set from the FrontSpotDensity key, falling back to "500".
            /// </summary>
            public string T_FrontSpotDensity = "";
            /// <summary>
            /// Set from the BackSpotWidth key, falling back to "3".
            /// </summary>
            public string T_BackSpotWidth = "";
            /// <summary>
            /// Set from the BackSpotHeight key, falling back to "3".
            /// </summary>
            public string T_BackSpotHeight = "";
            /// <summary>
            /// Set from the BackSpotDensity key, falling back to "500".
            /// </summary>
            public string T_BackSpotDensity = "";
            /// <summary>
            /// Set from the DepositSlipAsPCSize key. It has no fallback, so an absent key leaves it
            /// empty rather than "Yes" or "No".
            /// </summary>
            public string T_DepositSlipAsPCSize = "";
            /// <summary>
            /// Set from the TestAllItems key, with no fallback; empty when the key is missing.
            /// </summary>
            public string T_TestAllItems = "";
            /// <summary>
            /// Set from the TestMicrUpsideDown key, with no fallback; empty when the key is
            /// missing.
            /// </summary>
            public string T_TestMicrUpsideDown = "";
            /// <summary>
            /// Set from the OpValidEOFB key. From here through T_OpType, the "Op" fields get no
            /// fallback, apart from T_OpTypeEncoding and T_OpTypeByteOrder declared earlier, so
            /// each stays empty unless the file sets it.
            /// </summary>
            public string T_OpValidEOFB = "";
            /// <summary>
            /// Set from the OpCompG4 key, with no fallback.
            /// </summary>
            public string T_OpCompG4 = "";
            /// <summary>
            /// Set from the OpCompSize key, with no fallback.
            /// </summary>
            public string T_OpCompSize = "";
            /// <summary>
            /// Set from the OpDimensions key, with no fallback.
            /// </summary>
            public string T_OpDimensions = "";
            /// <summary>
            /// Set from the OpDecompression key, with no fallback.
            /// </summary>
            public string T_OpDecompression = "";
            /// <summary>
            /// Set from the OpDarkness key, with no fallback.
            /// </summary>
            public string T_OpDarkness = "";
            /// <summary>
            /// Set from the OpSpotNoise key, with no fallback.
            /// </summary>
            public string T_OpSpotNoise = "";
            /// <summary>
            /// Set from the OpImageSkew key, with no fallback.
            /// </summary>
            public string T_OpImageSkew = "";
            /// <summary>
            /// Set from the OpCorners key, with no fallback.
            /// </summary>
            public string T_OpCorners = "";
            /// <summary>
            /// Set from the OpMICRMismatch key, with no fallback. The matching is case-sensitive,
            /// so "OpMicrMismatch=" in the file would not reach this field.
            /// </summary>
            public string T_OpMICRMismatch = "";
            /// <summary>
            /// Filled only by the key spelled "OpIRDMICRMismatch", with upper-case MICR, even
            /// though the field itself spells it "Micr". A file line "OpIRDMicrMismatch=1" matches
            /// no branch and is ignored. No fallback applies.
            /// </summary>
            public string T_OpIRDMicrMismatch = "";
            /// <summary>
            /// Set from the OpResolution key, with no fallback.
            /// </summary>
            public string T_OpResolution = "";
            /// <summary>
            /// Set from the OpBW key, with no fallback.
            /// </summary>
            public string T_OpBW = "";
            /// <summary>
            /// Set from the OpMissingImage key, with no fallback.
            /// </summary>
            public string T_OpMissingImage = "";
            /// <summary>
            /// Set from the OpNotTIFF key, with no fallback.
            /// </summary>
            public string T_OpNotTIFF = "";
            /// <summary>
            /// Set from the OpWrongDataType key, with no fallback.
            /// </summary>
            public string T_OpWrongDataType = "";
            /// <summary>
            /// Set from the OpDataMismatch key, with no fallback.
            /// </summary>
            public string T_OpDataMismatch = "";
            /// <summary>
            /// Set from the OpOrientation key, with no fallback.
            /// </summary>
            public string T_OpOrientation = "";
            /// <summary>
            /// Set from the OpMultipleStrips key, with no fallback.
            /// </summary>
            public string T_OpMultipleStrips = "";
            /// <summary>
            /// Set from the OpX937Format key, with no fallback.
            /// </summary>
            public string T_OpX937Format = "";
            /// <summary>
            /// Set from the OpRes200dpi key, with no fallback. The key's lower-case "dpi" must
            /// match exactly.
            /// </summary>
            public string T_OpRes200dpi = "";
            /// <summary>
            /// Set from the OpFillOrder key, with no fallback.
            /// </summary>
            public string T_OpFillOrder = "";
            /// <summary>
            /// Set from the OpPhotoInterp key, with no fallback.
            /// </summary>
            public string T_OpPhotoInterp = "";
            /// <summary>
            /// Set from the OpEndianDir key, with no fallback.
            /// </summary>
            public string T_OpEndianDir = "";
            /// <summary>
            /// Set from the OpMissingTags key, with no fallback.
            /// </summary>
            public string T_OpMissingTags = "";
            /// <summary>
            /// Filled by the key "OPTIFFOptions", with both letters of "OP" in upper case, unlike
            /// the other "Op" keys. "OpTIFFOptions=..." matches no branch.
            /// </summary>
            public string T_OPTIFFOptions = "";
            /// <summary>
            /// Set from the OpSubFile key, with no fallback.
            /// </summary>
            public string T_OpSubFile = "";
            /// <summary>
            /// Set from the OpPrivateTags key, with no fallback.
            /// </summary>
            public string T_OpPrivateTags = "";
            /// <summary>
            /// Set from the OpPrintReady key, with no fallback.
            /// </summary>
            public string T_OpPrintReady = "";
            /// <summary>
            /// Set from the OpBalance key, with no fallback.
            /// </summary>
            public string T_OpBalance = "";
            /// <summary>
            /// Set from the OpType key, with no fallback. It is a separate key from OpTypeEncoding
            /// and OpTypeByteOrder, because the whole key must be equal, not just its start.
            /// </summary>
            public string T_OpType = "";
            /// <summary>
            /// Filled by the key "T_TIFFCorrectorSource", which keeps a "T_" prefix of its own, so
            /// the file must spell the key that way. "TIFFCorrectorSource=x" is ignored. No
            /// fallback applies.
            /// </summary>
            public string T_T_TIFFCorrectorSource = "";
            /// <summary>
            /// Filled by the key "T_TIFFCorrectorDest", again with the "T_" prefix in the key
            /// itself, and with no fallback.
            /// </summary>
            public string T_T_TIFFCorrectorDest = "";
            /// <summary>
            /// Filled by the key "C_AnalyzerICLFormat"; the field adds "T_" in front of that key.
            /// No fallback applies.
            /// </summary>
            public string T_C_AnalyzerICLFormat = "";
            /// <summary>
            /// Filled by the key "CB_OpenAnalysis", with no fallback.
            /// </summary>
            public string T_CB_OpenAnalysis = "";
            /// <summary>
            /// Set from the X9Viewer key. When empty after loading, it falls back to a fixed
            /// absolute path to an executable. Nothing checks that the path exists, for either the
            /// fallback or a value from the file.
            /// </summary>
            public string T_X9Viewer = "";
            /// <summary>
            /// Set from the XMLViewer key. When empty after loading, it falls back to a fixed
            /// absolute executable path that is not checked for existence.
            /// </summary>
            public string T_XMLViewer = "";
            /// <summary>
            /// Set from the txtViewer key (lower-case "txt"). Its fallback is a bare executable
            /// file name with no directory part.
            /// </summary>
            public string T_txtViewer = ""; 

        /// <summary>
        /// Returns everything after the first '=' in str. When str has no '=', j stays 0 and the
        /// result is str minus its first character, so "[Main]" gives "Main]" and "x" gives "". An
        /// empty string makes Substring(1) throw, which F_LoadSettingsFile catches and turns into
        /// an empty value.
        /// </summary>
        string F_GetValue(string str)
        {
            //get the property value, the value is located after
            //the first = sign

            int i, j = 0;
            // Scans left to right. Setting i to str.Length inside the match ends the loop at once,
            // so j records the first '=' rather than the last: for "a=b=c", j is 1.
            for (i = 0; i < str.Length; i++)
            {
                if (str[i] == '=')
                {
                    j = i;
                    // Forces the for condition to fail on the next test, acting as a break, so
                    // later '=' characters are never seen.
                    i = str.Length;
                }
            }
            // Skips the '=' at index j. Traced for "LogFile=x.txt": j is 7, and Substring(8)
            // returns "x.txt".
            return str.Substring(j + 1);
        }

        /// <summary>
        /// Returns the text before the first '='. When there is no '=', j stays 0 and the result is
        /// "", the same result as a line that starts with '='. Both kinds of line therefore yield
        /// an empty key that matches no branch in the loader. It does not throw for any non-null
        /// string, since j never exceeds the length.
        /// </summary>
        string F_GetType(string str)
        {
            //get the property name, the name is located before
            //the first = sign

            int i, j = 0;
            // Uses the same first-'=' scan as F_GetValue, so the key and value always come from
            // the same split point.
            for (i = 0; i < str.Length; i++)
            {
                if (str[i] == '=')
                {
                    j = i;
                    i = str.Length;
                }
            }
            // Takes the j characters before the '='. For "DimMinWidth=5.5", j is 11 and the key is
            // "DimMinWidth". For an empty line, j is 0 and the key is "".
            return str.Substring(0, j);
        }

        /// <summary>
        /// Returns false, having changed no field, when the file does not exist or cannot be opened
        /// for one of the caught reasons; in that case no fallback is applied either. Otherwise it
        /// reads every line, assigns each recognised key, closes the file, fills empty fallback
        /// fields and returns true, even if no key matched. A relative path is resolved against the
        /// process's current directory.
        /// </summary>
        public bool F_LoadSettingsFile(string strLoadFilename)
        {
            // These locals are overwritten for every line, so a key or value from one line never
            // leaks into the next.
            string strLine = "",
                   strType = "",
                   strValue = "";
            // Stays null until the open below succeeds. The loop is reached only after both the
            // stream and the reader exist.
            FileStream fIn = null;
            StreamReader fReadIn = null;
            // The rest of the method uses this copy of the argument.
            string LocalINI = strLoadFilename;

            // A null or empty path makes the FileInfo constructor throw before any try block, so
            // that exception goes to the caller instead of becoming false.
            FileInfo myFileInfo = new FileInfo(LocalINI);
            // Exists is false both for a missing file and for a path that names a directory, so
            // both cases return false here.
            if (!myFileInfo.Exists)
            {
                // Returning at this point skips the fallback block, so on a new instance the
                // fallback fields stay empty after a false result.
                return false;
            }

            try
            {
                // Opens the file read-only. If the file is removed or locked between the Exists
                // check and this call, the resulting exception is handled by the catches below.
                fIn = new FileStream(LocalINI, FileMode.Open, FileAccess.Read);
                // Wraps the stream in a StreamReader constructed with no explicit encoding, so the
                // text is read as UTF-8 unless a byte order mark indicates otherwise.
                fReadIn = new StreamReader(fIn);
            }
            catch (FileNotFoundException)
            {
                strLine = "File Not Found:" + LocalINI;
                // FileNotFoundException derives from IOException, so C# requires this catch to
                // come before the IOException one; both end in false.
                return false;
            }
            catch (NullReferenceException)
            {
                // A NullReferenceException during the open is also turned into a false result.
                return false;
            }
            catch (IOException)
            {
                // Covers the other I/O failures, such as a missing directory or a sharing
                // conflict. Exception types outside these three catches, for example
                // UnauthorizedAccessException, propagate to the caller.
                return false;
            }



            // The loop ends only through a break, either at end of file or when a read throws.
            while (true)
            {
                //read in the settings
                try
                {
                    // ReadLine returns the line without its terminator, so neither "\n" nor "\r\n"
                    // ever becomes part of a value.
                    strLine = fReadIn.ReadLine();
                }
                catch (Exception e2)
                {
                    // A read failure ends the loop without rethrowing. Keys already assigned keep
                    // their values, and the fallbacks and the true result still follow.
                    strLine = "";
                    break;
                }

                // A null from ReadLine means the end of the file has been reached.
                if (strLine == null)
                {
                    strLine = "";
                    break;
                }

                try
                {
                    // For a blank line, F_GetType returns "", which matches no branch below.
                    strType = F_GetType(strLine);
                }
                catch (Exception e2)
                {
                    // Resets the key to "" if F_GetType throws, and an empty key matches no
                    // branch, so such a line is skipped.
                    strType = "";
                }

                try
                {
                    // Throws for an empty line, because Substring(1) exceeds the length; the catch
                    // below then sets an empty value. A blank line is still harmless, because its
                    // key is also "".
                    strValue = F_GetValue(strLine);
                }
                catch (Exception e2)
                {
                    //reset this and continue
                    strValue = "";
                }


                // The == comparisons are ordinal and case-sensitive, and only the first matching
                // branch runs. A line such as "logfile=x" therefore matches nothing and is
                // dropped. Each key appears once in the chain, so branch order does not change
                // which field is set.
                if (strType == "LogFile")
                {
                    // Takes effect even when the value is empty. "LogFile=" overwrites the initial
                    // name with "", and no fallback restores it.
                    this.T_LogFile = strValue;
                }
                else
                    if (strType == "LogEnable")
                    {
                        // Overwrites the "Yes" initializer with the exact text found, whatever its
                        // case or spacing.
                        this.T_LogEnable = strValue;
                    }
                    else
                        if (strType == "FileName")
                        {
                            // Stores the text after the first '=' unchanged, so an '=' inside the
                            // file name survives.
                            this.T_FileName = strValue;
                        }
                        else
                            if (strType == "DestinationFile")
                            {
                                // A second DestinationFile line later in the file runs this
                                // assignment again, and the last one wins.
                                this.T_DestinationFile = strValue;
                            }
                            else
                                if (strType == "DestinationConvertToUCD")
                                {
                                    this.T_DestinationConvertToUCD = strValue;
                                }
                                else
                                    if (strType == "SourceConvertToUCD")
                                    {
                                        this.T_SourceConvertToUCD = strValue;
                                    }
                                    else
                                        if (strType == "AuxFileName")
                                        {
                                            this.T_AuxFileName = strValue;
                                        }
                                        else
                                            if (strType == "WorkingDirectory")
                                            {
                                                // No trailing separator is added, so the field holds
                                                // whatever form the file gives the path.
                                                this.T_WorkingDirectory = strValue;
                                            }
                                            else
                                                if (strType == "ResultsDirectory")
                                                {
                                                    this.T_ResultsDirectory = strValue;
                                                }
                                                else
                                                    if (strType == "ReportFile")
                                                    {
                                                        this.T_ReportFile = strValue;
                                                    }
                                                    else
                                                        if (strType == "PickFile")
                                                        {
                                                            this.T_PickFile = strValue;
                                                        }
                                                        else
                                                            if (strType == "AnalysisFile")
                                                            {
                                                                this.T_AnalysisFile = strValue;
                                                            }
                                                            else
                                                                if (strType == "ReturnCodeData")
                                                                {
                                                                    this.T_ReturnCodeData = strValue;
                                                                }
                                                                else
                                                                    if (strType == "SourceRec61Version")
                                                                    {
                                                                        // The value may be empty at this point; the fallback
                                                                        // to "1" happens only after the whole file has been
                                                                        // read.
                                                                        this.T_SourceRec61Version = strValue;
                                                                    }
                                                                    else
                                                                        if (strType == "DestRec61Version")
                                                                        {
                                                                            this.T_DestRec61Version = strValue;
                                                                        }
                                                                        else
                                                                            if (strType == "Encoding")
                                                                            {
                                                                                // An empty value here is replaced later by the
                                                                                // fallback, while any non-empty text, even a single
                                                                                // space, is kept.
                                                                                this.T_Encoding = strValue;
                                                                            }
                                                                            else
                                                                                if (strType == "ByteOrder")
                                                                                {
                                                                                    this.T_ByteOrder = strValue;
                                                                                }
                                                                                else
                                                                                    if (strType == "OpTypeEncoding")
                                                                                    {
                                                                                        this.T_OpTypeEncoding = strValue;
                                                                                    }
                                                                                    else
                                                                                        if (strType == "OpTypeByteOrder")
                                                                                        {
                                                                                            this.T_OpTypeByteOrder = strValue;
                                                                                        }
                                                                                        else
                                                                                            if (strType == "TIFFByteOrder")
                                                                                            {
                                                                                                this.T_TIFFByteOrder = strValue;
                                                                                            }
                                                                                            else
                                                                                                if (strType == "ConvertImages")
                                                                                                {
                                                                                                    // Stores the text as-is, so "Y", "yes" and "YES"
                                                                                                    // remain distinct strings.
                                                                                                    this.T_ConvertImages = strValue;
                                                                                                }
                                                                                                else
                                                                                                    if (strType == "ConvertNonABAtoCredit")
                                                                                                    {
                                                                                                        this.T_ConvertNonABAtoCredit = strValue;
                                                                                                    }
                                                                                                    else
                                                                                                        if (strType == "RepairImages")
                                                                                                        {
                                                                                                            this.T_RepairImages = strValue;
                                                                                                        }
                                                                                                        else
                                                                                                            if (strType == "TIFFCorrectRepairImages")
                                                                                                            {
                                                                                                                this.T_TIFFCorrectRepairImages = strValue;
                                                                                                            }
                                                                                                            else
                                                                                                                if (strType == "TIFFCorrectSingleFile")
                                                                                                                {
                                                                                                                    this.T_TIFFCorrectSingleFile = strValue;
                                                                                                                }
                                                                                                                else
                                                                                                                    if (strType == "RepairMaxImageSize")
                                                                                                                    {
                                                                                                                        // Kept as text; a non-numeric entry is stored
                                                                                                                        // without any error being raised here.
                                                                                                                        this.T_RepairMaxImageSize = strValue;
                                                                                                                    }
                                                                                                                    else
                                                                                                                        if (strType == "RepairThreshold")
                                                                                                                        {
                                                                                                                            this.T_RepairThreshold = strValue;
                                                                                                                        }
                                                                                                                        else
                                                                                                                            if (strType == "DimMinWidth")
                                                                                                                            {
                                                                                                                                // Whitespace is not trimmed, so "DimMinWidth= 5.5"
                                                                                                                                // stores " 5.5", and the fallback does not apply
                                                                                                                                // because the value is not empty.
                                                                                                                                this.T_DimMinWidth = strValue;
                                                                                                                            }
                                                                                                                            else
                                                                                                                                if (strType == "DimMaxWidth")
                                                                                                                                {
                                                                                                                                    this.T_DimMaxWidth = strValue;
                                                                                                                                }
                                                                                                                                else
                                                                                                                                    if (strType == "DimMinHeight")
                                                                                                                                    {
                                                                                                                                        this.T_DimMinHeight = strValue;
                                                                                                                                    }
                                                                                                                                    else
                                                                                                                                        if (strType == "DimMaxHeight")
                                                                                                                                        {
                                                                                                                                            this.T_DimMaxHeight = strValue;
                                                                                                                                        }
                                                                                                                                        else
                                                                                                                                            if (strType == "PCDimMinWidth")
                                                                                                                                            {
                                                                                                                                                // Shares the "5.5" fallback text with T_DimMinWidth,
                                                                                                                                                // but the two are read from separate keys and are
                                                                                                                                                // not linked.
                                                                                                                                                this.T_PCDimMinWidth = strValue;
                                                                                                                                            }
                                                                                                                                            else
                                                                                                                                                if (strType == "PCDimMaxWidth")
                                                                                                                                                {
                                                                                                                                                    this.T_PCDimMaxWidth = strValue;
                                                                                                                                                }
                                                                                                                                                else
                                                                                                                                                    if (strType == "PCDimMinHeight")
                                                                                                                                                    {
                                                                                                                                                        this.T_PCDimMinHeight = strValue;
                                                                                                                                                    }
                                                                                                                                                    else
                                                                                                                                                        if (strType == "PCDimMaxHeight")
                                                                                                                                                        {
                                                                                                                                                            this.T_PCDimMaxHeight = strValue;
                                                                                                                                                        }
                                                                                                                                                        else
                                                                                                                                                            if (strType == "DimMaxHeightDelta")
                                                                                                                                                            {
                                                                                                                                                                // An explicit value in the file replaces the ".60"
                                                                                                                                                                // fallback completely. No comparison against other
                                                                                                                                                                // dimension fields is made.
                                                                                                                                                                this.T_DimMaxHeightDelta = strValue;
                                                                                                                                                            }
                                                                                                                                                            else
                                                                                                                                                                if (strType == "DimMaxWidthDelta")
                                                                                                                                                                {
                                                                                                                                                                    this.T_DimMaxWidthDelta = strValue;
                                                                                                                                                                }
                                                                                                                                                                else
                                                                                                                                                                    if (strType == "CompMinFrontSize")
                                                                                                                                                                    {
                                                                                                                                                                        // Holds whatever text the file supplies. Min and max
                                                                                                                                                                        // pairs are not checked against each other at any
                                                                                                                                                                        // point in this class.
                                                                                                                                                                        this.T_CompMinFrontSize = strValue;
                                                                                                                                                                    }
                                                                                                                                                                    else
                                                                                                                                                                        if (strType == "CompMaxFrontSize")
                                                                                                                                                                        {
                                                                                                                                                                            this.T_CompMaxFrontSize = strValue;
                                                                                                                                                                        }
                                                                                                                                                                        else
                                                                                                                                                                            if (strType == "CompMinBackSize")
                                                                                                                                                                            {
                                                                                                                                                                                this.T_CompMinBackSize = strValue;
                                                                                                                                                                            }
                                                                                                                                                                            else
                                                                                                                                                                                if (strType == "CompMaxBackSize")
                                                                                                                                                                                {
                                                                                                                                                                                    this.T_CompMaxBackSize = strValue;
                                                                                                                                                                                }
                                                                                                                                                                                else
                                                                                                                                                                                    if (strType == "DarkMinFront")
                                                                                                                                                                                    {
                                                                                                                                                                                        // Assigned even when the value is empty, because the
                                                                                                                                                                                        // fallback runs only once, after the loop.
                                                                                                                                                                                        this.T_DarkMinFront = strValue;
                                                                                                                                                                                    }
                                                                                                                                                                                    else
                                                                                                                                                                                        if (strType == "DarkMaxFront")
                                                                                                                                                                                        {
                                                                                                                                                                                            this.T_DarkMaxFront = strValue;
                                                                                                                                                                                        }
                                                                                                                                                                                        else
                                                                                                                                                                                            if (strType == "DarkMinBack")
                                                                                                                                                                                            {
                                                                                                                                                                                                this.T_DarkMinBack = strValue;
                                                                                                                                                                                            }
                                                                                                                                                                                            else
                                                                                                                                                                                                if (strType == "DarkMaxBack")
                                                                                                                                                                                                {
                                                                                                                                                                                                    this.T_DarkMaxBack = strValue;
                                                                                                                                                                                                }
                                                                                                                                                                                                else
                                                                                                                                                                                                    if (strType == "FrontSkew")
                                                                                                                                                                                                    {
                                                                                                                                                                                                        // A repeated FrontSkew line overwrites the previous
                                                                                                                                                                                                        // value, so the value on the last such line wins.
                                                                                                                                                                                                        this.T_FrontSkew = strValue;
                                                                                                                                                                                                    }
                                                                                                                                                                                                    else
                                                                                                                                                                                                        if (strType == "BackSkew")
                                                                                                                                                                                                        {
                                                                                                                                                                                                            this.T_BackSkew = strValue;
                                                                                                                                                                                                        }
                                                                                                                                                                                                        else
                                                                                                                                                                                                            if (strType == "FTCUpperLeft")
                                                                                                                                                                                                            {
                                                                                                                                                                                                                // Each corner key is matched separately; no key sets
                                                                                                                                                                                                                // the four FTC fields together.
                                                                                                                                                                                                                this.T_FTCUpperLeft = strValue;
                                                                                                                                                                                                            }
                                                                                                                                                                                                            else
                                                                                                                                                                                                                if (strType == "FTCLowerLeft")
                                                                                                                                                                                                                {
                                                                                                                                                                                                                    this.T_FTCLowerLeft = strValue;
                                                                                                                                                                                                                }
                                                                                                                                                                                                                else
                                                                                                                                                                                                                    if (strType == "FTCUpperRight")
                                                                                                                                                                                                                    {
                                                                                                                                                                                                                        this.T_FTCUpperRight = strValue;
                                                                                                                                                                                                                    }
                                                                                                                                                                                                                    else
                                                                                                                                                                                                                        if (strType == "FTCLowerRight")
                                                                                                                                                                                                                        {
                                                                                                                                                                                                                            this.T_FTCLowerRight = strValue;
                                                                                                                                                                                                                        }
                                                                                                                                                                                                                        else
                                                                                                                                                                                                                            if (strType == "BTCUpperLeft")
                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                this.T_BTCUpperLeft = strValue;
                                                                                                                                                                                                                            }
                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                if (strType == "BTCLowerLeft")
                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                    this.T_BTCLowerLeft = strValue;
                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                    if (strType == "BTCUpperRight")
                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                        this.T_BTCUpperRight = strValue;
                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                        if (strType == "BTCLowerRight")
                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                            this.T_BTCLowerRight = strValue;
                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                            if (strType == "FrontSpotWidth")
                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                // Stored as text; the fallback "3" applies only if
                                                                                                                                                                                                                                                // this is still empty after the loop.
                                                                                                                                                                                                                                                this.T_FrontSpotWidth = strValue;
                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                if (strType == "FrontSpotHeight")
                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                    this.T_FrontSpotHeight = strValue;
                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                    if (strType == "FrontSpotDensity")
                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                        this.T_FrontSpotDensity = strValue;
                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                        if (strType == "BackSpotWidth")
                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                            this.T_BackSpotWidth = strValue;
                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                            if (strType == "BackSpotHeight")
                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                this.T_BackSpotHeight = strValue;
                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                if (strType == "BackSpotDensity")
                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                    this.T_BackSpotDensity = strValue;
                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                    if (strType == "ConfMinAuxOnUs")
                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                        // Any non-empty text from the file suppresses the
                                                                                                                                                                                                                                                                        // "94.0" fallback, including text that is not a
                                                                                                                                                                                                                                                                        // number.
                                                                                                                                                                                                                                                                        this.T_ConfMinAuxOnUs = strValue;
                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                        if (strType == "ConfMinRoute")
                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                            this.T_ConfMinRoute = strValue;
                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                            if (strType == "ConfMinOnUs")
                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                this.T_ConfMinOnUs = strValue;
                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                if (strType == "ConfMinAmount")
                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                    this.T_ConfMinAmount = strValue;
                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                    if (strType == "MinMicrConfidence")
                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                        // Stored as text and later defaulted to "80.0" only
                                                                                                                                                                                                                                                                                        // when empty.
                                                                                                                                                                                                                                                                                        this.T_MinMicrConfidence = strValue;
                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                        if (strType == "DepositSlipAsPCSize")
                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                            // No fallback exists for this field, so an empty
                                                                                                                                                                                                                                                                                            // value from the file stays empty.
                                                                                                                                                                                                                                                                                            this.T_DepositSlipAsPCSize = strValue;
                                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                                            if (strType == "TestAllItems")
                                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                                this.T_TestAllItems = strValue;
                                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                                if (strType == "TestMicrUpsideDown")
                                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                                    this.T_TestMicrUpsideDown = strValue;
                                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                                    if (strType == "OpValidEOFB")
                                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                                        // Like most fields whose names start with "Op", this
                                                                                                                                                                                                                                                                                                        // one keeps an empty value from the file, because it
                                                                                                                                                                                                                                                                                                        // has no fallback.
                                                                                                                                                                                                                                                                                                        this.T_OpValidEOFB = strValue;
                                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                                        if (strType == "OpCompG4")
                                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                                            this.T_OpCompG4 = strValue;
                                                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                                                            if (strType == "OpCompSize")
                                                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                                                this.T_OpCompSize = strValue;
                                                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                                                if (strType == "OpDimensions")
                                                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                                                    this.T_OpDimensions = strValue;
                                                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                                                    if (strType == "OpDecompression")
                                                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                                                        this.T_OpDecompression = strValue;
                                                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                                                        if (strType == "OpDarkness")
                                                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                                                            this.T_OpDarkness = strValue;
                                                                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                                                                            if (strType == "OpSpotNoise")
                                                                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                                                                this.T_OpSpotNoise = strValue;
                                                                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                                                                if (strType == "OpImageSkew")
                                                                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                                                                    this.T_OpImageSkew = strValue;
                                                                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                                                                    if (strType == "OpCorners")
                                                                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                                                                        this.T_OpCorners = strValue;
                                                                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                                                                        if (strType == "OpMICRMismatch")
                                                                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                                                                            this.T_OpMICRMismatch = strValue;
                                                                                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                                                                                            if (strType == "OpIRDMICRMismatch")
                                                                                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                                                                                // The key tested is "OpIRDMICRMismatch" with
                                                                                                                                                                                                                                                                                                                                                // upper-case MICR. Because the comparison is
                                                                                                                                                                                                                                                                                                                                                // case-sensitive, it must be spelled exactly this
                                                                                                                                                                                                                                                                                                                                                // way in the file.
                                                                                                                                                                                                                                                                                                                                                this.T_OpIRDMicrMismatch = strValue;
                                                                                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                                                                                if (strType == "OpResolution")
                                                                                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                                                                                    this.T_OpResolution = strValue;
                                                                                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                                                                                    if (strType == "OpBW")
                                                                                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                                                                                        this.T_OpBW = strValue;
                                                                                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                                                                                        if (strType == "OpMissingImage")
                                                                                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                                                                                            this.T_OpMissingImage = strValue;
                                                                                                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                                                                                                            if (strType == "OpNotTIFF")
                                                                                                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                                                                                                this.T_OpNotTIFF = strValue;
                                                                                                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                                                                                                if (strType == "OpWrongDataType")
                                                                                                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                                                                                                    this.T_OpWrongDataType = strValue;
                                                                                                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                                                                                                    if (strType == "OpDataMismatch")
                                                                                                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                                                                                                        this.T_OpDataMismatch = strValue;
                                                                                                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                                                                                                        if (strType == "OpOrientation")
                                                                                                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                                                                                                            this.T_OpOrientation = strValue;
                                                                                                                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                                                                                                                            if (strType == "OpMultipleStrips")
                                                                                                                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                                                                                                                this.T_OpMultipleStrips = strValue;
                                                                                                                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                                                                                                                if (strType == "OpX937Format")
                                                                                                                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                                                                                                                    // Only the exact key "OpX937Format" reaches this
                                                                                                                                                                                                                                                                                                                                                                                    // assignment.
                                                                                                                                                                                                                                                                                                                                                                                    this.T_OpX937Format = strValue;
                                                                                                                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                                                                                                                    if (strType == "OpRes200dpi")
                                                                                                                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                                                                                                                        this.T_OpRes200dpi = strValue;
                                                                                                                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                                                                                                                        if (strType == "OpFillOrder")
                                                                                                                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                                                                                                                            this.T_OpFillOrder = strValue;
                                                                                                                                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                                                                                                                                            if (strType == "OpPhotoInterp")
                                                                                                                                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                                                                                                                                this.T_OpPhotoInterp = strValue;
                                                                                                                                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                                                                                                                                if (strType == "OpEndianDir")
                                                                                                                                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                                                                                                                                    this.T_OpEndianDir = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                                                                                                                                    if (strType == "OpMissingTags")
                                                                                                                                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                                                                                                                                        this.T_OpMissingTags = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                                                                                                                                        if (strType == "OPTIFFOptions")
                                                                                                                                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                                                                                                                                            // Reached only by "OPTIFFOptions" with upper-case
                                                                                                                                                                                                                                                                                                                                                                                                            // "OP"; other capitalisations fall through every
                                                                                                                                                                                                                                                                                                                                                                                                            // branch.
                                                                                                                                                                                                                                                                                                                                                                                                            this.T_OPTIFFOptions = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                                                                                                                                                            if (strType == "OpSubFile")
                                                                                                                                                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                                                                                                                                                this.T_OpSubFile = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                                                                                                                                                if (strType == "OpPrivateTags")
                                                                                                                                                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                                                                                                                                                    this.T_OpPrivateTags = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                                                                                                                                                    if (strType == "OpPrintReady")
                                                                                                                                                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                                                                                                                                                        this.T_OpPrintReady = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                                                                                                                                                        if (strType == "OpBalance")
                                                                                                                                                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                                                                                                                                                            this.T_OpBalance = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                                                                                                                                                                            if (strType == "OpType")
                                                                                                                                                                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                                                                                                                                                                // Only a line whose key is exactly "OpType" reaches
                                                                                                                                                                                                                                                                                                                                                                                                                                // here. "OpTypeEncoding" and "OpTypeByteOrder"
                                                                                                                                                                                                                                                                                                                                                                                                                                // matched their own branches earlier in the chain.
                                                                                                                                                                                                                                                                                                                                                                                                                                this.T_OpType = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                                                                                                                                                                if (strType == "T_TIFFCorrectorSource")
                                                                                                                                                                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                                                                                                                                                                    // The file key includes the "T_" prefix, so this is
                                                                                                                                                                                                                                                                                                                                                                                                                                    // the one place where a key in the file itself
                                                                                                                                                                                                                                                                                                                                                                                                                                    // starts with "T_".
                                                                                                                                                                                                                                                                                                                                                                                                                                    this.T_T_TIFFCorrectorSource = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                                                                                                                                                                    if (strType == "T_TIFFCorrectorDest")
                                                                                                                                                                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                                                                                                                                                                        // Matched by "T_TIFFCorrectorDest", prefix included.
                                                                                                                                                                                                                                                                                                                                                                                                                                        this.T_T_TIFFCorrectorDest = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                                                                                                                                                                        if (strType == "C_AnalyzerICLFormat")
                                                                                                                                                                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                                                                                                                                                                            // The key is "C_AnalyzerICLFormat", and the field
                                                                                                                                                                                                                                                                                                                                                                                                                                            // name adds a "T_" in front of it.
                                                                                                                                                                                                                                                                                                                                                                                                                                            this.T_C_AnalyzerICLFormat = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                                        }
                                                                                                                                                                                                                                                                                                                                                                                                                                        else
                                                                                                                                                                                                                                                                                                                                                                                                                                            if (strType == "CB_OpenAnalysis")
                                                                                                                                                                                                                                                                                                                                                                                                                                            {
                                                                                                                                                                                                                                                                                                                                                                                                                                                // The key is "CB_OpenAnalysis".
                                                                                                                                                                                                                                                                                                                                                                                                                                                this.T_CB_OpenAnalysis = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                                            }
                                                                                                                                                                                                                                                                                                                                                                                                                                            else
                                                                                                                                                                                                                                                                                                                                                                                                                                                if (strType == "X9Viewer")
                                                                                                                                                                                                                                                                                                                                                                                                                                                {
                                                                                                                                                                                                                                                                                                                                                                                                                                                    // A non-empty value here replaces the fixed fallback
                                                                                                                                                                                                                                                                                                                                                                                                                                                    // path that the post-load step would otherwise set.
                                                                                                                                                                                                                                                                                                                                                                                                                                                    this.T_X9Viewer = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                                                }
                                                                                                                                                                                                                                                                                                                                                                                                                                                else
                                                                                                                                                                                                                                                                                                                                                                                                                                                    if (strType == "XMLViewer")
                                                                                                                                                                                                                                                                                                                                                                                                                                                    {
                                                                                                                                                                                                                                                                                                                                                                                                                                                        this.T_XMLViewer = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                                                    }
                                                                                                                                                                                                                                                                                                                                                                                                                                                    else
                                                                                                                                                                                                                                                                                                                                                                                                                                                        if (strType == "txtViewer")
                                                                                                                                                                                                                                                                                                                                                                                                                                                        {
                                                                                                                                                                                                                                                                                                                                                                                                                                                            // This is the last branch. A key that matches
                                                                                                                                                                                                                                                                                                                                                                                                                                                            // nothing in the chain leaves every field unchanged,
                                                                                                                                                                                                                                                                                                                                                                                                                                                            // and the loop simply reads the next line.
                                                                                                                                                                                                                                                                                                                                                                                                                                                            this.T_txtViewer = strValue;
                                                                                                                                                                                                                                                                                                                                                                                                                                                        }


            }
            // Runs once the loop has exited, whether it stopped at end of file or on a read error.
            // The fallback step below therefore sees every value read before the stop.
            fReadIn.Close();
            fIn.Close();

            //set default values if empty
            if (T_SourceRec61Version == "")
            {
                // Begins the fallback step. A field is defaulted only when it equals "" exactly,
                // so a missing key and a "Key=" line are treated the same, while a whitespace-only
                // value is kept. Trace: "SourceRec61Version=" stores "" during the loop and "1"
                // here.
                T_SourceRec61Version = "1";
            }
            // Applies the same empty-only rule to the destination version. The source and
            // destination fallbacks are independent of each other.
            if (T_DestRec61Version == "")
            {
                T_DestRec61Version = "1";
            }
            // "Encoding=" in the file gives "" and then "EBCDIC" here. "Encoding=UTF8" stays
            // "UTF8".
            if (T_Encoding == "")
            {
                T_Encoding = "EBCDIC";
            }
            // Gives ByteOrder its fixed fallback string when the file left it empty.
            if (T_ByteOrder == "")
            {
                T_ByteOrder = "Intel";
            }
            // Fills the encoding fallback for the OpType group, using the same "EBCDIC" text as
            // T_Encoding.
            if (T_OpTypeEncoding == "")
            {
                T_OpTypeEncoding = "EBCDIC";
            }
            // Fills the byte-order fallback for the OpType group, using the same string as
            // T_ByteOrder.
            if (T_OpTypeByteOrder == "")
            {
                T_OpTypeByteOrder = "Intel";
            }
            // The TIFF byte-order fallback is the same string as the general byte-order fallback.
            if (T_TIFFByteOrder == "")
            {
                T_TIFFByteOrder = "Intel";
            }
            // Defaults ConvertImages to "Yes" only if the file did not give a non-empty value.
            if (T_ConvertImages == "")
            {
                T_ConvertImages = "Yes";
            }
            // ConvertNonABAtoCredit falls back to "No".
            if (T_ConvertNonABAtoCredit == "")
            {
                T_ConvertNonABAtoCredit = "No";
            }
            // RepairImages falls back to "No".
            if (T_RepairImages == "")
            {
                T_RepairImages = "No";
            }
            // TIFFCorrectRepairImages falls back to "No".
            if (T_TIFFCorrectRepairImages == "")
            {
                T_TIFFCorrectRepairImages = "No";
            }
            // TIFFCorrectSingleFile falls back to "Yes", the opposite of the repair switches just
            // above.
            if (T_TIFFCorrectSingleFile == "")
            {
                T_TIFFCorrectSingleFile = "Yes";
            }
            // The fallback is the text "140000", not an integer. Anything that uses it has to
            // parse it.
            if (T_RepairMaxImageSize == "")
            {
                T_RepairMaxImageSize = "140000";
            }
            // RepairThreshold falls back to "6".
            if (T_RepairThreshold == "")
            {
                T_RepairThreshold = "6";
            }
            // The general dimension limits get their fallbacks first, then the PC-prefixed set.
            if (T_DimMinWidth == "")
            {
                T_DimMinWidth = "5.5";
            }
            // DimMaxWidth falls back to "9.0".
            if (T_DimMaxWidth == "")
            {
                T_DimMaxWidth = "9.0";
            }
            // DimMinHeight falls back to "2.0".
            if (T_DimMinHeight == "")
            {
                T_DimMinHeight = "2.0";
            }
            // DimMaxHeight falls back to "3.5".
            if (T_DimMaxHeight == "")
            {
                T_DimMaxHeight = "3.5";
            }
            // Fallbacks for the PC-prefixed dimension set, starting with "5.5".
            if (T_PCDimMinWidth == "")
            {
                T_PCDimMinWidth = "5.5";
            }
            // PCDimMaxWidth falls back to "6.25".
            if (T_PCDimMaxWidth == "")
            {
                T_PCDimMaxWidth = "6.25";
            }
            // PCDimMinHeight falls back to "2.0".
            if (T_PCDimMinHeight == "")
            {
                T_PCDimMinHeight = "2.0";
            }
            // PCDimMaxHeight falls back to "3.5".
            if (T_PCDimMaxHeight == "")
            {
                T_PCDimMaxHeight = "3.5";
            }
            // The fallback text is ".60", with no leading zero.
            if (T_DimMaxHeightDelta == "")
            {
                T_DimMaxHeightDelta = ".60";
            }
            // The fallback text is ".50", with no leading zero.
            if (T_DimMaxWidthDelta == "")
            {
                T_DimMaxWidthDelta = ".50";
            }
            // CompMinFrontSize falls back to "500".
            if (T_CompMinFrontSize == "")
            {
                T_CompMinFrontSize = "500";
            }
            // CompMaxFrontSize falls back to "99000".
            if (T_CompMaxFrontSize == "")
            {
                T_CompMaxFrontSize = "99000";
            }
            // CompMinBackSize falls back to "100".
            if (T_CompMinBackSize == "")
            {
                T_CompMinBackSize = "100";
            }
            // CompMaxBackSize falls back to "10000".
            if (T_CompMaxBackSize == "")
            {
                T_CompMaxBackSize = "10000";
            }
            // DarkMinFront falls back to "2.1".
            if (T_DarkMinFront == "")
            {
                T_DarkMinFront = "2.1";
            }
            // DarkMaxFront falls back to "39.0".
            if (T_DarkMaxFront == "")
            {
                T_DarkMaxFront = "39.0";
            }
            // DarkMinBack falls back to "0.0". A file value of "0" is not empty, so it is kept as
            // "0".
            if (T_DarkMinBack == "")
            {
                T_DarkMinBack = "0.0";
            }
            // DarkMaxBack falls back to "39.0".
            if (T_DarkMaxBack == "")
            {
                T_DarkMaxBack = "39.0";
            }
            // FrontSkew falls back to "10.0".
            if (T_FrontSkew == "")
            {
                T_FrontSkew = "10.0";
            }
            // BackSkew falls back to "10.0".
            if (T_BackSkew == "")
            {
                T_BackSkew = "10.0";
            }
            // The eight corner fields that follow each fall back to "1.0", each checked on its
            // own, so a file that sets only some corners keeps those values and defaults the rest.
            if (T_FTCUpperLeft == "")
            {
                T_FTCUpperLeft = "1.0";
            }
            if (T_FTCLowerLeft == "")
            {
                T_FTCLowerLeft = "1.0";
            }
            if (T_FTCUpperRight == "")
            {
                T_FTCUpperRight = "1.0";
            }
            if (T_FTCLowerRight == "")
            {
                T_FTCLowerRight = "1.0";
            }
            if (T_BTCUpperLeft == "")
            {
                T_BTCUpperLeft = "1.0";
            }
            if (T_BTCLowerLeft == "")
            {
                T_BTCLowerLeft = "1.0";
            }
            if (T_BTCUpperRight == "")
            {
                T_BTCUpperRight = "1.0";
            }
            if (T_BTCLowerRight == "")
            {
                T_BTCLowerRight = "1.0";
            }
            // The spot width and height fields fall back to "3", and the spot density fields to
            // "500", for front and back alike.
            if (T_FrontSpotWidth == "")
            {
                T_FrontSpotWidth = "3";
            }
            if (T_FrontSpotHeight == "")
            {
                T_FrontSpotHeight = "3";
            }
            if (T_FrontSpotDensity == "")
            {
                T_FrontSpotDensity = "500";
            }
            if (T_BackSpotWidth == "")
            {
                T_BackSpotWidth = "3";
            }
            if (T_BackSpotHeight == "")
            {
                T_BackSpotHeight = "3";
            }
            if (T_BackSpotDensity == "")
            {
                T_BackSpotDensity = "500";
            }
            // The three ConfMin fields for AuxOnUs, Route and OnUs fall back to "94.0".
            if (T_ConfMinAuxOnUs == "")
            {
                T_ConfMinAuxOnUs = "94.0";
            }
            if (T_ConfMinRoute == "")
            {
                T_ConfMinRoute = "94.0";
            }
            if (T_ConfMinOnUs == "")
            {
                T_ConfMinOnUs = "94.0";
            }
            // ConfMinAmount falls back to "0.0".
            if (T_ConfMinAmount == "")
            {
                T_ConfMinAmount = "0.0";
            }
            // MinMicrConfidence falls back to "80.0".
            if (T_MinMicrConfidence == "")
            {
                T_MinMicrConfidence = "80.0";
            }
            if (T_OpTypeEncoding == "")
            {
                T_OpTypeEncoding = "EBCDIC";
            }
            if (T_OpTypeByteOrder == "")
            {
                T_OpTypeByteOrder = "Intel";
            }
            // Supplies a fixed absolute executable path when X9Viewer was absent or empty. Its
            // existence is not checked.
            if (T_X9Viewer == "")
            {
                T_X9Viewer = "c:\\Program Files\\MelsaRia\\x9viewer\\x9viewer.exe";
            }
            // Supplies a fixed absolute executable path when XMLViewer was absent or empty.
            if (T_XMLViewer == "")
            {
                T_XMLViewer = "c:\\program files\\Internet Explorer\\iexplore.exe";
            }
            // Supplies a bare executable name, with no directory, when txtViewer was absent or
            // empty.
            if (T_txtViewer == "")
            {
                T_txtViewer = "notepad.exe";
            }

            // Reached whenever the file was opened. True does not mean that any key was recognised
            // or that the whole file was read, since a read error also ends up here.
            return true;

        }


    };
}
