/*
 * Imports X9.37 files into the database, either one file or every file in a directory.
 * LoadDirectoryToDB lists files, optionally through subdirectories, and tests each with
 * IsX937File. It hands each match to LoadFileToDB by rewriting SourceFileName on the shared
 * LoadOptions, then sorts names into successful, failed and non-X9.37 lists for a
 * DirectoryLoadResults. LoadFileToDB checks the license, builds an X9File on the loader's
 * ConnectionInfo, handles the vendor or channel part of the file name, and then lets X9File do the
 * load. RemoveAccountNums is a separate static step that blanks a field through X9Lib and logs any
 * failure.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Data.SqlClient;
using System.IO;
using System.Collections;
using MelsaRia.Tools;
using MelsaRia.Internal.Licensing;
using MelsaRia.X9SQL.Linq;
using MelsaRia.X9SQL.ICL;
using MelsaRia.X9Lib;

namespace MelsaRia.X9SQL
{
    namespace Import
    {
        public class X9Loader : IDisposable
        {
            #region .: Properties :.
            /// <summary>
            /// Reads and writes through Conn, so it throws if Conn has been set to null.
            /// </summary>
            public string DBConnectionString 
            {
                get { return Conn.ConnectionString; }
                set { Conn.ConnectionString = value; }
            }

            public ConnectionInfo Conn { get; set; }

            /// <summary>
            /// Written only by LoadDirectoryToDB when its loop throws; nothing here clears it
            /// between calls.
            /// </summary>
            private string m_strErrorMessage = "";
            public string ErrorMessage
            {
                get { return m_strErrorMessage; }
            }

            /// <summary>
            /// Copied onto each X9File that LoadFileToDB creates.
            /// </summary>
            private bool m_bWriteToEventLog = true;
            public bool WriteToEventLog
            {
                get { return m_bWriteToEventLog; }
                set { m_bWriteToEventLog = value; }
            }

            #endregion

            #region .: Constructors :.
            public X9Loader()
            {
                // This constructor leaves the connection string to be set later through
                // DBConnectionString or Conn.
                Conn = new ConnectionInfo();
            }

            public X9Loader(string strDBConnectionString)
            {
                Conn = new ConnectionInfo(strDBConnectionString);
            }
            #endregion

            #region .: Methods :.
            /// <summary>
            /// Failures inside the file loop are reported through result codes rather than thrown.
            /// </summary>
            public DirectoryLoadResults LoadDirectoryToDB(LoadOptions o)
            {
                #region .: Process directory and its sub-directories :.
                ResultCode eResult = ResultCode.Empty;
                string strErrorMessage = "";
                List<string> lstAllFiles = null;
                List<string> lstSuccessfulLoadedFiles = null;
                List<string> lstFailedLoadedFiles = null;
                List<string> lstNonX937Files = null;
                List<string> lstX937Files = null;
                int nIndex = 0;

                // When the directory is missing, every list stays null, so the results report zero
                // counts and null arrays.
                if (Directory.Exists(o.SourceDirectory))
                {
                    // Get a list of all files to process.
                    lstAllFiles = new List<string>();
                    lstSuccessfulLoadedFiles = new List<string>();
                    lstFailedLoadedFiles = new List<string>();
                    lstNonX937Files = new List<string>();
                    lstX937Files = new List<string>();
                    try
                    {
                        lstAllFiles = GetDirectoryFiles(o.SourceDirectory, o.Recursive);

                        // Loop thru each file name.
                        foreach (string strFileName in lstAllFiles)
                        {
                            // Incremented before the file is handled, so after a throw it is the
                            // 1-based position of the failing file: 3 means the third file listed.
                            nIndex++;
                            if (IsX937File(strFileName))
                            {
                                lstX937Files.Add(strFileName);

                                // Rewrites the caller's options so that LoadFileToDB sees this
                                // file; the object keeps the last name afterwards.
                                o.SourceFileName = strFileName;
                                // A non-Success result only marks this file as failed, but an
                                // exception ends the whole loop and skips all later files.
                                if (LoadFileToDB(o).LastOperationResult == ResultCode.Success)
                                {
                                    lstSuccessfulLoadedFiles.Add(strFileName);
                                }
                                else
                                {
                                    lstFailedLoadedFiles.Add(strFileName);
                                }

                            }
                            else
                            {
                                lstNonX937Files.Add(strFileName);
                            }
                        }
                        // Success means the loop finished, even if some files failed to load.
                        eResult = ResultCode.Success;
                    }
                    catch (Exception ex)
                    {
                        // The text goes to this loader's ErrorMessage; the results object receives
                        // strErrorMessage, which stays empty on this path.
                        m_strErrorMessage = ex.Message + " (Index: " + nIndex.ToString() + "'";
                        eResult = ResultCode.DirectoryLoadingError;
                    }
                }
                else
                {
                    strErrorMessage = "Source directory is missing or invalid.";
                    eResult = ResultCode.DirectoryDoesNotExist;
                }

                // Lists are copied to arrays, and the total counts every listed file, whether
                // processed or not.
                return new DirectoryLoadResults(o.SourceDirectory, eResult, strErrorMessage,
                                                lstAllFiles == null ? 0 : lstAllFiles.Count,
                                                lstSuccessfulLoadedFiles == null ? null : lstSuccessfulLoadedFiles.ToArray(),
                                                lstFailedLoadedFiles == null ? null : lstFailedLoadedFiles.ToArray(),
                                                lstX937Files == null ? null : lstX937Files.ToArray(),
                                                lstNonX937Files == null ? null : lstNonX937Files.ToArray());
                #endregion
            }

            public X9File LoadFileToDB(LoadOptions o)
            {
                X9File iclFile = null;

                // Checked before anything else, so an unlicensed call throws without touching the
                // file.
                if (AmpLM.AMPSQL_IsEnabled() != 1)
                {
                    throw new Exception("The current MelsaRia license does not include AMPSQL.");
                }

                try
                {
                    // Process the ICL file data

                    // At the begining of LoadFileToDB there are some stuff that gets initialized.
                    // That is why iclFile.FileName line of code must appear before the LoadFileToDB call.
                    iclFile = new X9File(Conn);
                    iclFile.FinalFileRestingDirectory = o.FinalFileRestingDirectory;
                    iclFile.FileName = o.SourceFileName ;

                    iclFile.WriteToEventLog = m_bWriteToEventLog;
                    iclFile.FileRef = o.FileRef;

                    // Look for Channel_ID or Vendor number and remove the channel or vendor from the file name.
                    bool bOk = true;
                    // The choice reads X9Settings.VendorMode at call time; o.VendorMode is not
                    // consulted here.
                    if (X9Settings.VendorMode)
                    {
                        bOk = iclFile.ProcessVendorInFileName(o);
                    }
                    else
                    {
                        bOk = iclFile.ProcessChannelInFileName(o);
                    }
                    // When the name check fails, the X9File is returned without loading, and this
                    // method does not assign LastOperationResult.
                    if (bOk)
                    {
                            // Load the ICL file into the database
                            iclFile.LastOperationResult = iclFile.LoadFileToDB(o);
                    }
                }
                catch
                {
                    throw;
                }
                return iclFile;
            }

            /// <summary>
            /// Decides by the first five bytes only. A missing, unreadable or locked file gives
            /// false because every exception is swallowed.
            /// </summary>
            public static bool IsX937File(string strFileName)
            {
                bool bResult = false;
                FileStream fsICLFile = null;
                try
                {
                    if (File.Exists(strFileName))
                    {
                        byte[] arystrHeader = new byte[5];

                        fsICLFile = new FileStream(strFileName, FileMode.Open, FileAccess.Read, FileShare.Read);
                        // A file shorter than five bytes leaves the unread array slots at zero.
                        fsICLFile.Read(arystrHeader, 0, 5);
                        // Closing here and again in finally is harmless; the finally block covers
                        // the case where Read throws.
                        fsICLFile.Close();

                        // [0] == 80 is for the old file v1.0
                        // [3] == 80 is for file v2.5
                        if (arystrHeader[3] == 80)
                        {
                            bResult = true;
                        }
                        else if (arystrHeader[0] == 80)
                        {
                            bResult = true;
                        }
                        else
                        {
                            bResult = false;
                        }
                    }
                }
                catch
                {
                }
                finally
                {
                    if (fsICLFile != null)
                    {
                        fsICLFile.Close();
                    }
                }
                return bResult;
            }

            /// <summary>
            /// Files are returned in this order: the top directory's files first, then each
            /// subdirectory's files, depth-first, before those of its children. For example: root
            /// files, then A, then A\B, then C.
            /// </summary>
            private List<string> GetDirectoryFiles(string strDirName, bool bRecursive)
            {
                List<string> lstFiles = new List<string>();

                // A missing directory yields an empty list, not an exception.
                if (Directory.Exists(strDirName))
                {
                    // Add all the files in the directory
                    string[] arReturnFiles = Directory.GetFiles(strDirName);
                    foreach (string strReturnFile in arReturnFiles)
                    {
                        lstFiles.Add(strReturnFile);
                    }

                    if (bRecursive) // Search for directories in the directory
                    {
                        RecursiveDirectorySearch(strDirName, lstFiles);
                    }
                }
                return lstFiles;
            }

            private void RecursiveDirectorySearch(string sDirName, List<string> arFiles)
            {
                if (arFiles == null)
                {
                    arFiles = new List<string>();
                }

                // An exception, such as an access error, ends the search at this level; files
                // already added stay in the list.
                try
                {
                    // Search for and process directories
                    string[] sDirNames = Directory.GetDirectories(sDirName);
                    foreach (string sNewDirName in sDirNames)
                    {
                        // Now add all the files in the sub directory to the arFiles ArrayList
                        foreach (string sSubDirFileName in Directory.GetFiles(sNewDirName))
                        {
                            arFiles.Add(sSubDirFileName);
                        }
                        RecursiveDirectorySearch(sNewDirName, arFiles);
                    }
                }
                catch (Exception)
                {
                }
            }

            /// <summary>
            /// Set all the Account Numbers (ReceivingDFIAcctNo & ReceivingDFIAcctName) of the 25 records to blank.
            /// The AN is really not used in our system so we remove it them from the file.
            /// Allow using the Init of X9File class since other parameters might not be set.
            /// </summary>
            /// <param name="iclName">Name of the ICL file to remove account numbers.</param>
            /// <returns></returns>
            public static bool RemoveAccountNums(LoadOptions o, string iclName)
            {
                // Returns true only when SetAllFields reports Success or one of the two
                // FieldDefAlreadySet results, which are treated as success.
                bool bOk = false;
                DBLogger dbLogger = new DBLogger();
                try
                {
                    IX9Lib iLib = new X9Lib.X9Lib();
                    iLib.WorkingDirectory = o.WorkFolder;
                    X9Lib.X9Result nResult = iLib.SetAllFields(iclName, 26, 6, "");// Remove all the Last-RecordType-08-25-26 - ReceivingDFIAcctNo
                    if (nResult == X9Result.FieldDefAlreadySet_SameValue ||
                        nResult == X9Result.FieldDefAlreadySet_ReplaceValue)
                    {
                        nResult = X9Result.Success;
                    }
                    // A failure is logged through DBLogger and raised as a notification, then
                    // reported as false rather than thrown.
                    if (nResult != X9Result.Success) // At lease on field was not removed.
                    {
                        dbLogger.LogErrorMessage("Unable to remove account numbers from " + iclName + ". " + iLib.LastMessage);
                        Notification.Error("File", dbLogger.LastMessage, null, false);
                    }
                    bOk = (nResult == X9Result.Success);
                }
                catch (Exception ex)
                {
                    // Exceptions get the same logging and notification, and the method also
                    // returns false.
                    dbLogger.LogErrorMessage(ex, "Unable to remove account numbers from " + iclName);
                    Notification.Error("File", dbLogger.LastMessage, null, false);
                }
                return bOk;
            }

            #endregion

            #region IDisposable Members

            /// <summary>
            /// Does nothing, so disposing a loader releases nothing and the loader can still be
            /// used afterwards.
            /// </summary>
            public void Dispose()
            {
            }

            #endregion
        }
    }
}
