/*
 * Carries the settings for an import run and the summary of a directory import.
 * DirectoryLoadResults is a read-only snapshot that the loader builds once: its constructor stores
 * the file lists, and each count property reports 0 for a null list, as all lists are when the
 * source directory does not exist. LoadOptions holds source paths, duplicate checks,
 * sequence-number settings, 28-record settings and retry settings. Its constructor fills defaults,
 * two of them from X9Settings, and ToString renders an aligned report, checking the sequence
 * format through SeqNumGenerator.
 */
namespace MelsaRia.X9SQL
{
    namespace Import
    {
        /// <summary>
        /// Read-only result of a directory import; its values come only through the constructor.
        /// </summary>
        public class DirectoryLoadResults
        {
            #region .: Constructors :.
            /// <summary>
            /// The arrays are kept by reference, not copied, and may be null when the directory was
            /// missing.
            /// </summary>
            public DirectoryLoadResults(string strDirName, ResultCode eResult, string strErrorMessage, int nFileCount,
                                        string[] arSuccessfulLoadedFiles, string[] arFailedLoadedFiles, string[] arX937Files,  string[] arNonX937Files)
            {
                m_strDirName = strDirName;
                m_eResult = eResult;
                m_strErrorMessage = strErrorMessage;
                m_arSuccessfulLoadedFiles = arSuccessfulLoadedFiles;
                m_arFailedLoadedFiles = arFailedLoadedFiles;
                m_arX937Files = arX937Files;
                m_arNonX937Files = arNonX937Files;
                m_nFileCount = nFileCount;
            }
            #endregion

            #region .: Properties :.
            public string DirectoryName
            {
                get { return m_strDirName; }
            }

            public string ErrorMessage
            {
                get { return m_strErrorMessage; }
            }

            public ResultCode Result
            {
                get { return m_eResult; }
            }

            /// <summary>
            /// As filled by X9Loader.LoadDirectoryToDB, this counts every file found, X9.37 or not,
            /// including files never reached when an exception stopped the loop.
            /// </summary>
            public int TotalFilesAttemptedCount
            {
                get { return m_nFileCount; }
            }

            /// <summary>
            /// Returns 0 rather than throwing when the list is null; the other count properties
            /// follow the same rule.
            /// </summary>
            public int SuccessfullyLoadedFilesCount
            {
                get
                {
                    int nCount = 0;
                    if (m_arSuccessfulLoadedFiles != null)
                    {
                        nCount = m_arSuccessfulLoadedFiles.Length;
                    }
                    return nCount;
                }
            }

            public int X937FilesCount
            {
                get
                {
                    int nCount = 0;
                    if (m_arX937Files != null)
                    {
                        nCount = m_arX937Files.Length;
                    }
                    return nCount;
                }
            }

            public int NonX937FilesCount
            {
                get
                {
                    int nCount = 0;
                    if (m_arNonX937Files != null)
                    {
                        nCount = m_arNonX937Files.Length;
                    }
                    return nCount;
                }
            }

            public int FailedLoadedFilesCount
            {
                get
                {
                    int nCount = 0;
                    if (m_arFailedLoadedFiles != null)
                    {
                        nCount = m_arFailedLoadedFiles.Length;
                    }
                    return nCount;
                }
            }

            /// <summary>
            /// Returns the stored array itself, so changes made through it are seen by every
            /// reader; it can be null.
            /// </summary>
            public string[] SuccessfulLoadedFiles
            {
                get { return m_arSuccessfulLoadedFiles; }
            }

            public string[] FailedLoadedFiles
            {
                get { return m_arFailedLoadedFiles; }
            }

            public string[] X937Files
            {
                get { return m_arX937Files; }
            }

            public string[] NonX937Files
            {
                get { return m_arNonX937Files; }
            }

            #endregion

            #region .: Members :.

            private ResultCode m_eResult;
            private string[] m_arX937Files;
            private string[] m_arNonX937Files;
            private string[] m_arSuccessfulLoadedFiles;
            private string[] m_arFailedLoadedFiles;
            private int m_nFileCount;
            /// <summary>
            /// These defaults are overwritten by the constructor, which may pass null.
            /// </summary>
            private string m_strErrorMessage = "";
            private string m_strDirName = "";
            #endregion
        }

        /// <summary>
        /// Options for one import run, passed to X9Loader; X9Loader.LoadDirectoryToDB rewrites
        /// SourceFileName on this same instance for each file it loads.
        /// </summary>
        public class LoadOptions
        {
            #region .: Source Files :.
            public string SourceDirectory { get; set; }
            /// <summary>
            /// After a directory load this holds the name of the last X9.37 file processed, not the
            /// value the caller set.
            /// </summary>
            public string SourceFileName { get; set; }
            /// <summary>
            /// Used as the X9Lib working directory by X9Loader.RemoveAccountNums.
            /// </summary>
            public string WorkFolder { get; set; }
            public int ChannelID { get; set; }
            public long FileRef { get; set; }
            public bool ConserveMemory { get; set; }
            #endregion

            #region .: LoadOptions :.
            public bool Recursive { get; set; }
            /// <summary>
            /// Defaults to true, unlike the duplicate checks below, which all default to false.
            /// </summary>
            public bool AllowDuplicateFiles { get; set; }

            /// <summary>
            /// If this is set to true the underlining database may not commit
            /// a transaction if the file contains duplicate images.
            /// </summary>
            public bool CheckForDuplicateImages { get; set; }
            
            /// <summary>
            /// If this is set to true the overlining software may not commit
            /// a transaction if the file contains duplicate MICR lines.
            /// </summary>
            public bool CheckForDuplicateMicr { get; set; }

            public bool CheckForDuplicateSeqNums { get; set; }

            public string FinalFileRestingDirectory { get; set; }

            public bool CheckForDuplicateItems { get; set; }

            public bool IfAuxIsNullUseRTandOnUsOnly { get; set; }

            /// <summary>
            /// This is required when the value of the AutoInsert28Records is set to true.
            /// </summary>
            public bool AutoGenerateSeqNums { get; set; }
            /// <summary>
            /// Only Y, M, D and C are accepted, up to 15 characters. The default uses all 15: a
            /// four-digit year, a two-digit month and day, and a seven-digit counter.
            /// </summary>
            public string SeqNumFormat { get; set; }
            public ECounterType SeqNumCounterType { get; set; }


            /// <summary>
            /// This is required when the value of the property
            /// EndorsingBankIdentifier is set to 2 for Routing
            /// Number Change Notice. 
            /// </summary>
            public bool AutoInsert28Records { get; set; }
            public string EndorsingBankRoutingNum { get; set; }
            public EEndorsingBankIdentifier EndorsingBankIdentifier { get; set; }
            public bool RejectFileIfTooManyDuplicates { get; set; }
            /// <summary>
            /// Defaults to 100, while MaxReturnDuplicatesAllowed defaults to 0.
            /// </summary>
            public int MaxDuplicatesAllowed { get; set; }
            public int MaxReturnDuplicatesAllowed { get; set; }

            public int NumberOfRetries { get; set; }
            public int WaitBetweenRetriesMs { get; set; }

            /// <summary>
            /// Copied from X9Settings when the object is built, so later changes to X9Settings do
            /// not reach an existing instance; ReturnDepositMode is set the same way.
            /// </summary>
            public bool VendorMode { get; set; }

            public bool AutoGenForwardFileAfterIngest { get; set; }
            public bool AutoGenReturnFileAfterIngest { get; set; }

            public bool ReturnDepositMode { get; set; }

            #endregion
            #region .: Methods :.
            public LoadOptions()
            {
                Recursive = false;
                AllowDuplicateFiles = true;
                
                CheckForDuplicateImages = false;
                CheckForDuplicateItems = false;
                CheckForDuplicateSeqNums = false;
                CheckForDuplicateMicr = false;

                AutoGenerateSeqNums = false;
                SeqNumFormat = "YYYYMMDDCCCCCCC";
                SeqNumCounterType = ECounterType.Continuous;

                AutoInsert28Records = false;
                EndorsingBankIdentifier = EEndorsingBankIdentifier.PayorBank;
                RejectFileIfTooManyDuplicates = false;
                MaxDuplicatesAllowed = 100;
                MaxReturnDuplicatesAllowed = 0;
                IfAuxIsNullUseRTandOnUsOnly = false;

                NumberOfRetries = 3;
                WaitBetweenRetriesMs = 10000;
                VendorMode = X9Settings.VendorMode;
                AutoGenForwardFileAfterIngest = false;
                AutoGenReturnFileAfterIngest = false;
                // ConserveMemory is on by default, while every duplicate check and auto-generation
                // flag starts off.
                ConserveMemory = true;

                ReturnDepositMode = X9Settings.ReturnDeposits_Routing_InReturns_OutForwards;
            }

            /// <summary>
            /// Left-aligns a label in a 34-character column so that values start at the same
            /// position. For example, "Recursive:" (10 characters) gets 24 trailing spaces.
            /// PadRight never truncates, so a 35-character label such as "Reject File If Too Many
            /// Duplicates:" gets no padding and its value follows directly.
            /// </summary>
            private string Pad(string str)
            {
                return str.PadRight(34);
            }

            /// <summary>
            /// Three spaces plus 31 also totals 34, so indented sub-options keep their values in
            /// the same column as Pad. "Auto Generate Sequence Numbers:" is exactly 31 characters
            /// and just fits.
            /// </summary>
            private string Indent(string str)
            {
                return "   " + str.PadRight(31);
            }
            /// <summary>
            ///  Display the values of the input variables.
            /// </summary>
            /// <returns></returns>
            public override string ToString()
            {
                System.Text.StringBuilder s = new System.Text.StringBuilder("** X9SQL Load Options **");
                s.Append(System.Environment.NewLine);

                #region .: Source Files :.
                // Source lines are skipped when empty; every other line below is always written.
                if (!string.IsNullOrEmpty(SourceDirectory))
                {
                    s.Append(Pad("Source Directory:"));
                    s.Append(SourceDirectory);
                    s.Append(System.Environment.NewLine);
                }

                if (!string.IsNullOrEmpty(SourceFileName))
                {
                    s.Append(Pad("Source File Name:"));
                    s.Append(SourceFileName);
                    s.Append(System.Environment.NewLine);
                }
                #endregion

                #region .: Load Options :.
                s.Append(Pad("Recursive:"));
                s.Append(Recursive.ToString());
                s.Append(System.Environment.NewLine);

                s.Append(Pad("Allow UpdateIsDuplicate Files:"));
                s.Append(AllowDuplicateFiles.ToString());
                s.Append(System.Environment.NewLine);

                s.Append(Pad("Check For UpdateIsDuplicate Images:"));
                s.Append(CheckForDuplicateImages.ToString());
                s.Append(System.Environment.NewLine);

                // Appending a null string adds nothing, so an unset directory prints an empty
                // value after its label.
                s.Append(Pad("Final File Resting Directory:"));
                s.Append(FinalFileRestingDirectory);
                s.Append(System.Environment.NewLine);

                s.Append(Pad("Check For UpdateIsDuplicate Items:"));
                s.Append(CheckForDuplicateItems.ToString());
                s.Append(System.Environment.NewLine);

                s.Append(Pad("Reject File If Too Many Duplicates:"));
                s.Append(RejectFileIfTooManyDuplicates.ToString());
                s.Append(System.Environment.NewLine);

                s.Append(Indent("Max Duplicates Allowed:"));
                s.Append(MaxDuplicatesAllowed.ToString());
                s.Append(System.Environment.NewLine);

                s.Append(Pad("Auto Insert 28 Records:"));
                s.Append(AutoInsert28Records.ToString());
                s.Append(System.Environment.NewLine);

                s.Append(Indent("Auto Generate Sequence Numbers:"));
                s.Append(AutoGenerateSeqNums.ToString());
                // The note appears only when generation is on but 28-record insertion is off.
                if (!AutoInsert28Records && AutoGenerateSeqNums)
                {
                    s.Append(" (Ingored unless 'Auto Insert 28 Records' is true)");
                }
                s.Append(System.Environment.NewLine);

                s.Append(Indent("Sequence Number Format:"));
                s.Append(SeqNumFormat);
                try
                {
                    // A throwaway SeqNumGenerator with its default 15-character limit checks the
                    // format. A failure is shown inline, so ToString does not throw for a bad
                    // format.
                    new SeqNumGenerator().ValidateFormat(SeqNumFormat);
                }
                catch (System.Exception ex)
                {
                    s.AppendFormat(" (Invalid: {0})", ex.Message);
                }
                s.Append(System.Environment.NewLine);

                s.Append(Indent("Sequence Number Counter Type:"));
                s.Append(SeqNumCounterType.ToString());
                s.Append(System.Environment.NewLine);

                s.Append(Pad("Endorsing Bank Routing Num:"));
                s.Append(EndorsingBankRoutingNum);
                s.Append(System.Environment.NewLine);

                s.Append(Pad("Endorsing Bank Identifier:"));
                s.Append(EndorsingBankIdentifier.ToString());
                s.Append(System.Environment.NewLine);

                // Properties not appended here, such as the retry settings and the MICR and
                // sequence-number duplicate checks, do not appear in the report.
                s.Append(Pad("Process Vendors:"));
                s.Append(VendorMode.ToString());
                s.Append(System.Environment.NewLine);
                #endregion

                return s.ToString();
            }
            #endregion
        }
    }
}
