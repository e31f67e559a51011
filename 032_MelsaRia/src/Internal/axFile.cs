using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;

namespace MelsaRia.Internal
{
    /// <summary>
    /// File helpers with retries
    /// </summary>
    public static class axFile
    {

        /// <summary>Move a file first by copying and deleting then renaming the file before moving
        /// Do not use a sleep before the move</summary>
        /// <param name="strFileName"></param>
        /// <param name="strTargetDir"></param>
        /// <param name="bOverwrite"></param>
        /// <returns>Used return value to continue to use chained programming </returns>
        public static string MoveFileUsingTemp(string strFileName, string strTargetDir, bool bOverwrite = false)
        {
            string fileName = Path.GetFileName(strFileName);
            string nameWithTmp = fileName + ".tmp";
            string sourceWithTmp = strFileName + ".tmp";
            string destTmp = Path.Combine(strTargetDir, nameWithTmp);
            string dest = Path.Combine(strTargetDir, fileName);

            // With overwrite on, a stale source .tmp and an existing destination are removed
            // first, otherwise the Move calls below throw when their targets exist.
            if (bOverwrite)
            {
                File.Delete(sourceWithTmp);
                if (dest.ToUpper() != strFileName.ToUpper())
                    File.Delete(dest);
            }
               

            // The source is renamed to .tmp first so other readers stop picking it up under its
            // real name. The copy lands as .tmp in the target and is only renamed to the final
            // name once complete.
            File.Move(strFileName, sourceWithTmp);
            // When the source and target folders are the same, the .tmp paths match, and the copy
            // is skipped because the file is already in place.
            if (sourceWithTmp.ToUpper() != destTmp.ToUpper())
                File.Copy(sourceWithTmp, destTmp, true);
            File.Move(destTmp, dest);
            // In the same-folder case the .tmp file has already been moved away, and File.Delete
            // on a missing file does not throw.
            File.Delete(sourceWithTmp);
            return dest;
        }

        /// <summary>WARNING-NO RETRY</summary>
        /// <param name="strFileName"></param>
        /// <param name="strTargetDir"></param>
        /// <returns>Used return value to continue to use chained programming </returns>
        public static string CopyFile(string strFileName, string strTargetDir)
        {
            string sFullPath = "";
            try
            {
                sFullPath = Path.Combine(strTargetDir, Path.GetFileName(strFileName));
                File.Copy(strFileName, sFullPath, true);
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }
            return sFullPath;
        }


        /// <summary>with retry</summary>
        /// <param name="strFileName"></param>
        /// <param name="strTargetDir"></param>
        /// <returns>Used return value to continue to use chained programming </returns>
        public static string CopyFileWithRetry(string strFileName, string strTargetDir, int numberOfRetries, int waitBetweenRetriesMs = 1000)
        {
            string sFullPath = null;
            try
            {
                // The loop runs numberOfRetries+1 times, so 0 means a single attempt. A failed
                // attempt waits waitBetweenRetriesMs before the next one.
                for (int i = 0; i <= numberOfRetries; i++)
                {
                    try
                    {
                        sFullPath = CopyFile(strFileName, strTargetDir);
                        //check after retry ... get confident that file is there...
                        if (waitBetweenRetriesMs > 0)
                            PauseUntilFileComplete(sFullPath, waitBetweenRetriesMs);
                        break;  //end loop after success
                    }
                    catch
                    {
                        // Only the last failure is rethrown. Each failed CopyFile call also writes
                        // its own event-log entry.
                        if (i >= numberOfRetries)
                            throw;
                        if (waitBetweenRetriesMs > 0)
                            Thread.Sleep(waitBetweenRetriesMs);
                    }
                }
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }
            return sFullPath;
        }


        /// <summary>WARNING-NO RETRY</summary>
        /// <param name="strFileName"></param>
        /// <param name="strNewFileName"></param>
        /// <returns>Used return value to continue to use chained programming </returns>
        public static string CopyFileAndRename(string strFileName, string strNewFileName, int ms = 1000)
        {
            try
            {
                File.Copy(strFileName, strNewFileName, true);
                PauseUntilFileComplete(strNewFileName, ms);
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }
            return strNewFileName;
        }


        /// <summary>with retry</summary>
        /// <param name="strFileName"></param>
        /// <param name="strNewFileName"></param>
        /// <returns>Used return value to continue to use chained programming </returns>
        public static string CopyFileAndRenameWithRetry(string strFileName, string strNewFileName, int numberOfRetries, int waitBetweenRetriesMs = 1000)
        {
            try
            {
                for (int i = 0; i <= numberOfRetries; i++)
                {
                    try
                    {
                        File.Copy(strFileName, strNewFileName, true);
                        //check after retry ... get confident that file is there...
                        if (waitBetweenRetriesMs > 0)
                            PauseUntilFileComplete(strNewFileName, waitBetweenRetriesMs);
                        break;  //end loop after success
                    }
                    catch
                    {
                        if (i >= numberOfRetries)
                            throw;
                        if (waitBetweenRetriesMs > 0)
                            Thread.Sleep(waitBetweenRetriesMs);
                    }
                }
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }
            return strNewFileName;
        }

        /// <summary>
        /// Move a file by copying and deleting and waiting and retrying
        /// </summary>
        /// <param name="strFileName">Source File path</param>
        /// <param name="strTargetDir">Target Directory</param>
        /// <param name="nSleepMs">How long to wait between confirm retries</param>
        /// <param name="tries">How many tries to wait for the file to be available</param>
        /// <param name="nConfirmSleepMs"></param>
        /// <param name="nConfirmTries"></param>
        /// <returns>Used return value to continue to use chained programming </returns>
        public static string MoveFile(string strFileName, string strTargetDir, int nSleepMs = 1000, int tries = 72000, int nConfirmSleepMs = 0, int nConfirmTries = 0)
        {
            string sFullPath = "";
            string stepName = "Before Copy";
            try
            {
                //can not recusively copy!  Could do check to see if the directory exists and just slap on a .tmp at the end...

                sFullPath = Path.Combine(strTargetDir, Path.GetFileName(strFileName));

                //we are already there..no need to copy!
                if (strFileName.ToLower() == sFullPath.ToLower())
                    return sFullPath;

                if (!File.Exists(strFileName))
                    throw new Exception($"Unable to move {strFileName} to {sFullPath}. {strFileName} does not exist.");

                // The defaults of 1000 ms and 72000 tries allow up to about 20 hours of waiting
                // for the source to unlock before the copy starts.
                PauseUntilFileComplete(strFileName, nSleepMs, tries, true, nConfirmSleepMs, nConfirmTries);  //rid system of the file that you know is there ... wait for it

                stepName = "Copy";
                File.Copy(strFileName, sFullPath, true);

                stepName = "After Copy and Before Delete";
                // The source is deleted only after the copy can be opened exclusively, so a
                // failure before this point leaves the original in place.
                PauseUntilFileComplete(sFullPath, nSleepMs, tries, true, nConfirmSleepMs, nConfirmTries);  //NF: make sure the copy is complete

                stepName = "Delete";
                File.Delete(strFileName);
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);

                // stepName shows how far the move got, so the caller can tell whether the source
                // still exists.
                throw new Exception($"Error moving file in the {stepName} step", ex);
            }
            return sFullPath;
        }


        /// <summary>
        /// Checks whether the file can be opened exclusively right now
        /// </summary>
        /// <param name="strFileName">File path</param>
        /// <param name="msg">Error message when the file is not accessible</param>
        /// <returns>true when accessible</returns>
        public static bool IsAccessible(string strFileName, out string msg)
        {
            msg = "";
            bool bSuccess = true;
            try
            {
                // No sleep and a single open attempt, then 6 opens 10 ms apart. Any of those
                // failing reports the file as not accessible.
                PauseUntilFileComplete(strFileName, 0, 1, true, 10, 5);  //rid system of the file that you know is there ... wait for it
            }
            catch (Exception e)
            {
                bSuccess = false;
                msg = e.Message;
            }
            return bSuccess;
        }


        /// <summary>
        /// Move a file by copying and deleting and waiting and confirming...no retrying
        /// </summary>
        /// <param name="strFileName">Source File path</param>
        /// <param name="strNewFileName">Target File path</param>
        /// <param name="sleepMs">How long to wait between confirm retries</param>
        /// <param name="readyTries">How many tries to wait for the file to be available</param>
        /// <returns>Used return value to continue to use chained programming </returns>
        public static string MoveFileAndRename(string strFileName, string strNewFileName, int sleepMs = 200, int readyTries = 10)
        {
            try
            {
                if (!File.Exists(strFileName))
                    throw new Exception($"Unable to move {strFileName} to {strNewFileName}. {strFileName} does not exist.");

                PauseUntilFileComplete(strFileName, sleepMs, readyTries, true, 10, 5);  //rid system of the file that you know is there ... wait for it

                File.Copy(strFileName, strNewFileName, true);

                PauseUntilFileComplete(strNewFileName, sleepMs, readyTries, true, 10, 5);  //NF: make sure the copy is complete

                DeleteFile(strFileName);
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }
            return strNewFileName;
        }

        /// <summary>
        /// Delete a file with retry 3 times
        /// </summary>
        /// <param name="strFileName">Source File path</param>
        /// <returns>true success</returns>
        public static bool DeleteFile(string strFileName, bool throwException = true)
        {
            bool bSuccess = false;
            if (String.IsNullOrEmpty(strFileName))
            {
                if (throwException)
                    throw new Exception("Filename is not set for Delete file");
                else
                    return false;
            }
            else
            {
                // 3 attempts with a 100 ms sleep after each of the first two failures. Deleting a
                // missing file succeeds, because File.Delete does not throw for it.
                for (int i = 0; i < 3; i++)
                {
                    try
                    {
                        File.Delete(strFileName);
                        bSuccess = true;
                    }
                    catch (Exception ex)
                    {
                        if (i >= 2)  //fail after the 3rd try
                        {
                            axLogging.LogErrorMessage(ex);
                            if (throwException)
                                throw;
                        }
                        else
                            Thread.Sleep(100);  //sleep and try again...
                        continue;  //go to next 
                    }
                    break; //already succeeded
                }
            }
            return bSuccess;
        }

        /// <summary>
        /// Tries to open the file and return the stream (does not confirm ability to close)
        /// </summary>
        /// <param name="strFileName"></param>
        /// <returns></returns>
        public static StreamReader GetStreamReader(string strFileName)
        {
            for (int i = 0; i < 10; i++)
            {
                StreamReader oStream = null;

                try
                {
                    oStream = new StreamReader(strFileName);
                }
                catch (Exception ex)
                {
                    if (i >= 9)  //fail after the 10th try
                    {
                        axLogging.LogErrorMessage(ex);
                        // ReSharper disable once PossibleIntendedRethrow
                        throw;
                    }
                    else
                        Thread.Sleep(100);  //sleep and try again...
                    continue;  //go to next 
                }

                // The caller owns the returned reader and must dispose it.
                return oStream;
            }

            return null;
        }



        /// <summary>
        /// More severe version does an open a file for read and every 1/2 second while checking and waiting 3 min if it opens it backdown and waits].   
        /// Catches common open streams with CSV files.  
        /// Calls with nConfirmTries = 5 and nConfirmSleepMs (10ms).   
        /// Must be closed 10 0 50 1000 1600ms.  
        /// Throws exception when fails after specified tries and sleeps
        /// </summary>
        /// <param name="strFileName">Full path</param>
        /// <param name="nSleepMs">Time to sleep before first time</param>
        /// <param name="tries">Number of tries before throwing exception</param>
        /// <param name="nConfirmSleepMs">Time to sleep before closing and confirming</param>
        /// <param name="nConfirmTries">Number of Times to make sure file is still accessible and not locked after opening</param>
        /// <returns></returns>
        public static bool PauseUntilFileComplete(string strFileName, int nSleepMs = 1000, int tries = 180, bool bThrow = true, int nConfirmSleepMs = 10, int nConfirmTries = 5)
        {
            string techyInfo;
            return PauseUntilFileComplete(strFileName, nSleepMs, tries, bThrow, nConfirmSleepMs, nConfirmTries, out techyInfo);
        }


        public static bool PauseUntilFileComplete(string strFileName, int nSleepMs, int tries, bool bThrow, int nConfirmSleepMs, int nConfirmTries, out string techyInfo)
        {
            bool success = true;
            string msg = "";
            techyInfo = "";
            double minReadTimeMs = 99999999999;
            double maxReadTimeMs = 0;
            long openTries = 0;
            Benchmark ben = new Benchmark();
            try
            {
                //check if the could read it during the confirm loop only
                for (int j = 0; j <= nConfirmTries; j++)
                {
                    //CsvRead is bad at checking this OpenFile is locked j by CsvRead ...
                    System.IO.Stream fileStream = null;
                    for (int i = 0; i < tries; i++)
                    {
                        var t = new Benchmark();
                        t.Start();
                        openTries++;
                        try
                        {
                            // FileShare.None fails while any other handle is open, so a successful
                            // open means no one else is writing the file.
                            fileStream = File.Open(strFileName, FileMode.Open, FileAccess.Read, FileShare.None);
                            t.Stop();
                            break;
                        }
                        catch (IOException e)
                        {
                            msg = e.Message;
                            // The sleep follows every failed open, including the last. Worst-case
                            // time per round is about tries × nSleepMs: 180 × 1000 ms = 3 minutes
                            // with the defaults.
                            System.Threading.Thread.Sleep(nSleepMs);
                        }
                        finally
                        {
                            // The finally block also runs on failed attempts. t was started but
                            // not stopped, so reading DurationMilliseconds stops it there.
                            minReadTimeMs = t.DurationMilliseconds < minReadTimeMs ? t.DurationMilliseconds : minReadTimeMs;
                            maxReadTimeMs = t.DurationMilliseconds > maxReadTimeMs ? t.DurationMilliseconds : maxReadTimeMs;
                        }
                    }

                    if (fileStream == null)
                    {
                        success = false;
                        break;
                    }
                    else
                    {
                        success = true;
                        fileStream.Close();
                    }

                    if (j < nConfirmTries) //wait on all except the last time into the loop after the last sleep
                        System.Threading.Thread.Sleep(nConfirmSleepMs);

                }
            }
            catch (Exception e)
            {
                success = false;
                msg = e.Message;
            }
            finally
            {
                try
                {
                    techyInfo = $"PauseUntilFileComplete ReadAccessTotal:{ben.DurationNoSpace } MinOpenMs:{minReadTimeMs:0} MaxOpenMs:{maxReadTimeMs:0} OpenTries:{openTries} (Inputs: nSleepMs:{nSleepMs} tries:{tries} bThrow:{bThrow} nConfirmSleepMs:{nConfirmSleepMs} nConfirmTries:{nConfirmTries}";
                }
                catch (Exception e)
                {
                    techyInfo = "Error formatting techy info: " + e.Message;
                }
            }

            if (bThrow && !success)
                throw new Exception("Error waiting for file " + msg);

            return success;
        }


        public static void WriteAllTextWithRetry(string filename, string data)
        {
            for (int i = 0; i < 5; i++)
            {
                try
                {
                    File.WriteAllText(filename, data);
                }
                catch
                {
                    if (i >= 4)
                        throw;
                    else
                    {
                        System.Threading.Thread.Sleep(100);
                        continue; //write it again
                    }
                }
                break; //success
            }
        }

        public static string ReadAllTextWithRetry(string filename)
        {
            String strStatus = "";
            for (int i = 0; i < 5; i++)
            {
                try
                {
                    strStatus = File.ReadAllText(filename);
                }
                catch
                {
                    if (i >= 4)
                        throw;
                    else
                    {
                        System.Threading.Thread.Sleep(100);
                        continue; //read it again
                    }
                }
                break; //success
            }
            return strStatus;
        }


        /// <summary>
        /// Moves all regular files from one folder to another with a retry and pause on open
        /// </summary>
        /// <param name="fromFolder">from folder for all files in the folder (not subfolders)</param>
        /// <param name="toFolder">to folder (does not create the folder yet)</param>
        /// <param name="sleepMs">MS sleeps</param>
        /// <param name="numberTries">Tries for file to be unlocked</param>
        /// <param name="confirmSleepMs">MS to siimulate using it to make sure it's fine</param>
        /// <param name="confirmTries">Tries for file to be unlocked before confirming that it is fine</param>
        /// <returns></returns>
        public static int MoveFiles(string fromFolder, string toFolder, int sleepMs = 1000, int numberTries = 72000, int confirmSleepMs = 0, int confirmTries = 0)
        {
            int numberOfFiles = 0;
            try
            {
                foreach (string sourceFullPath in Directory.EnumerateFiles(fromFolder))
                {
                    if ((sourceFullPath == null) || (!File.Exists(sourceFullPath)))
                        throw new Exception($"Unable to move {sourceFullPath} to {fromFolder}. {sourceFullPath} does not exist.");

                    string newSourceFullPath = Path.Combine(toFolder, Path.GetFileName(sourceFullPath));

                    PauseUntilFileComplete(sourceFullPath, sleepMs, numberTries, true, confirmSleepMs, confirmTries);  //preserve system of the file that you know is there ... wait for it
                    File.Copy(sourceFullPath, newSourceFullPath, true);
                    PauseUntilFileComplete(newSourceFullPath, sleepMs, numberTries, true, confirmSleepMs, confirmTries);  //NF: make sure the copy is complete
                    // The count goes up before the delete, so a failed delete still counts the
                    // file even though it throws.
                    ++numberOfFiles;
                    File.Delete(sourceFullPath);
                }
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }
            return numberOfFiles;
        }


        /// <summary>
        /// Determines if file is really a file and not a folder
        /// </summary>
        /// <param name="fileOrFolder"></param>
        /// <returns></returns>
        public static bool IsFile(string fileOrFolder)
        {
            bool bResult = false;
            System.IO.FileAttributes attr = System.IO.File.GetAttributes(fileOrFolder);
            if ((attr & FileAttributes.Directory) == FileAttributes.Directory)
                bResult = false;
            else
                bResult = true;
            return bResult;
        }


        /// <summary>
        /// Find files with the specified extensions.  Does not do recursive searches
        /// </summary>
        /// <param name="sourceDirectory">where to look</param>
        /// <param name="extensions">pdf,tif,zip ...no wildcards</param>
        /// <returns></returns>
        public static List<string> FindFilesWithExtensions(string sourceDirectory, List<string> extensions)
        {
            //Clean periods
            for (int i = 0; i < extensions.Count; i++)
            {
                // Dots are removed so ".PDF" and "pdf" match the extensions found. This changes
                // the caller's list in place, and it is not lowercased, so entries must already be
                // lowercase.
                extensions[i] = extensions[i].Replace(".", "");
            }

            List<string> files = Directory.EnumerateFiles(sourceDirectory, "*.*", SearchOption.TopDirectoryOnly).Where(file => file != null && extensions.Contains(Path.GetExtension(file).TrimStart('.').ToLower())).ToList();
            return files;
        }


        public static string NormalizePath(string path)
        {
            // new Uri requires an absolute path or URI, and throws otherwise.
            return Path.GetFullPath(new Uri(path).LocalPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar).ToUpperInvariant();
        }


        /// <summary>
        /// Combines several unsafe APIs to insure that the file specified resides with the expected path - prevents using a direct path like c:\
        /// </summary>
        /// <param name="path"></param>
        /// <param name="expectedRootpath"></param>
        /// <returns></returns>
        public static bool ValidateSafePath(string path, string expectedRootpath)
        {

            string fullInputFilePath = Path.GetFullPath(path);

            // The check is an ordinal, case-sensitive prefix test on the full path, ending at a
            // folder boundary so sibling folders that begin with the same name do not match.
            // An empty root (Path.GetPathRoot of a relative path) accepts any path, as before.
            string rootPath = expectedRootpath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            if (!(rootPath.Length == 0 || fullInputFilePath == rootPath || fullInputFilePath.StartsWith(rootPath + Path.DirectorySeparatorChar, StringComparison.Ordinal)))
                throw new Exception("Path " + path + " is not safe. Not in " + expectedRootpath);

            return true;
        }

        public static byte[] SafeReadAllBytes(this string path, string expectedRootPath)
        {
            //normalize the names for comparison
            if (Path.GetFullPath(path).ToLower().StartsWith(expectedRootPath.ToLower()))
                return File.ReadAllBytes(path);
            else
            {
                throw new Exception("Path " + path + " is not safe-cannot read file into byte array. Not in " + expectedRootPath);
            }
        }


        public static void SafeFileCopy(this string sourceFileName, string destFileName, string expectedRootPath)
        {
            // Only the destination is checked against the root; the source can be any path.
            if (ValidateSafePath(destFileName, expectedRootPath))
                System.IO.File.Copy(sourceFileName, destFileName, true);
        }

        public static void SafeFileDelete(this string fileName, string expectedRootPath)
        {
            if (ValidateSafePath(fileName, expectedRootPath))
                System.IO.File.Delete(fileName);
        }

        public static bool SafeFolderCreate(string folder)
        {
            bool success = true;
            try
            {
                Directory.CreateDirectory(folder); //creates whole path
            }
            catch (Exception ex)
            {
                success = false;
                axLogging.LogErrorMessage(ex);
            }
            return success;
        }


        public static string AddSuffixBeforeExtension(string filenameWithPath, string suffix)
        {
            var directory = Path.GetDirectoryName(filenameWithPath);
            string filename = Path.GetFileNameWithoutExtension(filenameWithPath);
            var extension = Path.GetExtension(filenameWithPath);
            return Path.Combine(directory, $"{filename}{suffix}{extension}");
        }
    }
}
