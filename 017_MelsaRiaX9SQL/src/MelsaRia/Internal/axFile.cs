/*
 * Moves, copies, deletes and reads files, retrying or waiting until a file is free.
 * PauseUntilFileComplete is the shared gate: a file counts as ready once it can be opened for
 * reading with no sharing. The move and copy methods call it before and after copying, so a source
 * is deleted only after its copy can be opened. Failures are logged through axLogging and
 * rethrown. The last region resolves paths against a root folder and refuses to read, copy to or
 * delete outside it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;

namespace MelsaRia.Internal
{
    public static class axFile
    {
        /// <summary>
        /// Renames the source to name.tmp in place, copies that into the target folder under the
        /// .tmp name and renames it there. It then deletes the local .tmp, so the final name
        /// appears in the target folder only once the copy is whole. Without bOverwrite, an
        /// existing target makes the last File.Move throw.
        /// </summary>
        public static string MoveFileUsingTemp(string strFileName, string strTargetDir, bool bOverwrite = false)
        {
            string strOnlyFileName = Path.GetFileName(strFileName);
            string strTempFileName = strOnlyFileName + ".tmp";
            string strTempPathAndFileName = strFileName + ".tmp";
            string strTargetTempPathAndFileName = Path.Combine(strTargetDir, strTempFileName);
            string strTargetPathAndFileName = Path.Combine(strTargetDir, strOnlyFileName);
            if (bOverwrite)
            {
                File.Delete(strTempPathAndFileName);
                // The case-insensitive check stops an overwrite from deleting the source when the
                // target folder is the source's own folder.
                if (strTargetPathAndFileName.ToUpper() != strFileName.ToUpper())
                    File.Delete(strTargetPathAndFileName);
            }
            File.Move(strFileName, strTempPathAndFileName);
            //in case temp and target are in the same folder
            if (strTempPathAndFileName.ToUpper() != strTargetTempPathAndFileName.ToUpper()) File.Copy(strTempPathAndFileName, strTargetTempPathAndFileName, true);
            // When both .tmp paths match, the copy was skipped and this Move renames the only
            // .tmp. The following Delete then finds no file, which File.Delete accepts without
            // error.
            File.Move(strTargetTempPathAndFileName, strTargetPathAndFileName);
            File.Delete(strTempPathAndFileName);
            return strTargetPathAndFileName;
        }
        public static string CopyFile(string strFileName, string strTargetDir)
        {
            string strTargetPathAndFileName = "";
            try
            {
                 strTargetPathAndFileName = Path.Combine(strTargetDir, Path.GetFileName(strFileName));
                 File.Copy(strFileName, strTargetPathAndFileName, true);
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }
            return strTargetPathAndFileName;
        }

        /// <summary>
        /// The copy overwrites, then the new file must open exclusively within 180 tries spaced ms
        /// apart. With the default of 1000 ms this waits about three minutes before throwing.
        /// </summary>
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

        public static string CopyFileAndRenameWithRetry(string strFileName, string strNewFileName, int numberOfRetries, int waitBetweenRetriesMs = 1000)
        {
            try
            {
                // The bound is inclusive, so numberOfRetries 2 gives three attempts. A readiness
                // failure after the copy also counts as a failed attempt.
                for (int i = 0; i <= numberOfRetries; i++)
                {
                    try
                    {
                        File.Copy(strFileName, strNewFileName, true);
                        // A wait of 0 skips both the readiness check and the pause between
                        // attempts.
                        if (waitBetweenRetriesMs > 0)
                        {
                            PauseUntilFileComplete(strNewFileName, waitBetweenRetriesMs);
                        }
                        break;
                    }
                    catch
                    {
                        if (i >= numberOfRetries)
                        {
                            throw;
                        }
                        if (waitBetweenRetriesMs > 0)
                        {
                            Thread.Sleep(waitBetweenRetriesMs);
                        }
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
        /// With the defaults, each wait allows 72000 tries one second apart, about 20 hours, with a
        /// single pass and no confirmation.
        /// </summary>
        public static string MoveFile(string strFileName, string strTargetDir, int nSleepMs = 1000, int tries = 72000, int nConfirmSleepMs = 0, int nConfirmTries = 0)
        {
            string strTargetPathAndFileName = "";
            // step names the phase reached, so the wrapping exception tells whether the failure
            // came before, during or after the copy, or at the delete.
            var step = "Before Copy";
            try
            {
                strTargetPathAndFileName = Path.Combine(strTargetDir, Path.GetFileName(strFileName));
                if (!File.Exists(strFileName))
                {
                    throw new Exception(String.Format("Unable to move {0} to {1}. {0} does not exist.", strFileName, strTargetPathAndFileName));
                }
                // The source is copied only after it opens exclusively, and deleted only after the
                // copy does, so a failed copy leaves the source in place.
                PauseUntilFileComplete(strFileName, nSleepMs, tries, true, nConfirmSleepMs, nConfirmTries);
                step = "Copy";
                File.Copy(strFileName, strTargetPathAndFileName, true);
                step = "After Copy and Before Delete";
                PauseUntilFileComplete(strTargetPathAndFileName, nSleepMs, tries, true, nConfirmSleepMs, nConfirmTries);
                step = "Delete";
                File.Delete(strFileName);
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw new Exception(String.Format("Error moving file in the {0} step", step), ex);
            }

            return strTargetPathAndFileName;
        }
        public static bool IsAccessible(string strFileName, out string msg)
        {
            msg = "";
            bool success = true;
            try
            {
                // Each pass makes one open attempt with no sleep, but the default confirmation
                // makes six passes 10 ms apart. If any pass fails, the thrown message becomes msg
                // and the result is false.
                PauseUntilFileComplete(strFileName, 0, 1);    
            }
            catch (Exception Ex)
            {
                success = false;
                msg = Ex.Message;
            }

            return success;
        }

        public static string MoveFileAndRename(string strFileName, string strNewFileName, int sleepMs = 200, int readyTries = 10)
        {
            try
            {
                if (!File.Exists(strFileName))
                {
                    throw new Exception(String.Format("Unable to move {0} to {1}. {0} does not exist.", strFileName, strNewFileName));
                }

                // With the defaults, each wait allows ten tries 200 ms apart, about two seconds.
                // The source is removed through DeleteFile, so its retries apply.
                PauseUntilFileComplete(strFileName, sleepMs, readyTries);
                File.Copy(strFileName, strNewFileName, true);
                PauseUntilFileComplete(strNewFileName, sleepMs, readyTries);
                DeleteFile(strFileName);
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }
            return strNewFileName;
        }

        public static bool DeleteFile(string strFileName, bool throwException = true)
        {
            bool success = false;
            if (string.IsNullOrEmpty(strFileName))
            {
                if (throwException)
                {
                    throw new Exception("Filename is not set for Delete file");
                }
                else
                {
                    return false;
                }
            }
            // Makes three attempts 100 ms apart, and only the third failure is logged and then
            // thrown or reported as false. File.Delete does not fail on a missing file, so a
            // missing file counts as success.
            for (int i = 0; i < 3; i++)
            {
                try
                {
                    File.Delete(strFileName);
                    success = true;

                }
                catch (Exception ex)
                {
                    if (i >= 2)
                    {
                        axLogging.LogErrorMessage(ex);
                        if (throwException)
                        {
                            throw;
                        }
                    }
                    else
                    {
                        Thread.Sleep(100);
                    }
                    continue; // retry
                }
                break;
            }
            return success;
        }

        /// <summary>
        /// Makes up to ten attempts to open, 100 ms apart. The caller owns the returned reader and
        /// must dispose it.
        /// </summary>
        public static StreamReader GetStreamReader(string strFileName)
        {
            StreamReader sr = null;
            for (int i = 0; i < 10; i++)
            {
                try
                {
                    sr = new StreamReader(strFileName);
                }
                catch (Exception ex)
                {
                    if (i >= 9)
                    {
                        axLogging.LogErrorMessage(ex);
                        throw;
                    }
                    Thread.Sleep(100);
                    continue; // retry
                }
                break;
            }
            return sr;
        }
        
        public static bool PauseUntilFileComplete(string strFileName, int nSleepMs = 1000, int tries = 180, bool bThrow = true, int nConfirmSleepMs = 10, int nConfirmTries = 5)
        {
            string techyInfo;
            // Runs the same wait and drops the diagnostic text.
            return PauseUntilFileComplete(strFileName, nSleepMs, tries, bThrow, nConfirmSleepMs, nConfirmTries, out techyInfo);
        }
        public static bool PauseUntilFileComplete(string strFileName, int nSleepMs, int tries, bool bThrow, int nConfirmSleepMs, int nConfirmTries, out string techyInfo)
        {
            bool success = true;
            string errMsg = "";
            techyInfo = "";
            // Starts far above any real timing so that the first try replaces it.
            double minMs = 99999999999;
            double maxMs = 0;
            long totalTries = 0;
            Benchmark fileCheckTime = new Benchmark();
            try
            {
                // With nConfirmTries = 2, the file is checked up to three times. A failed pass
                // ends the check.
                for (int j = 0; j <= nConfirmTries; j++) // confirm only; if we pass on first try, we will be here nConfirmTries+1 times confirming it is still there
                {
                    Stream stream = null;
                    for (int i = 0; i < tries; i++)
                    {
                        //open a stream to the file to determine if its ready for processing
                        Benchmark thisTry = new Benchmark();
                        thisTry.Start();
                        totalTries++;
                        try
                        {
                            // FileShare.None lets the open succeed only when no other handle is
                            // open on the file. A missing file raises FileNotFoundException, which
                            // is an IOException, so it is retried as well.
                            stream = File.Open(strFileName, FileMode.Open, FileAccess.Read, FileShare.None);
                            thisTry.Stop();
                            break;
                        }
                        catch (IOException ex)
                        {
                            // The sleep runs before the finally block, so a failed try's measured
                            // time includes nSleepMs. With 1000 ms, MaxOpenMs is about 1000 or
                            // more whenever any try failed.
                            errMsg = ex.Message;
                            Thread.Sleep(nSleepMs);
                        }
                        finally
                        {
                            minMs = thisTry.DurationMilliseconds < minMs ? thisTry.DurationMilliseconds : minMs;
                            maxMs = thisTry.DurationMilliseconds > maxMs ? thisTry.DurationMilliseconds : maxMs;
                        }
                    }
                    // A tries value of zero or less leaves the stream null, so the check fails
                    // without opening anything.
                    if (stream == null)
                    {
                        success = false;
                        break;
                    }
                    else
                    {
                        success = true;
                        stream.Close();
                    }
                    // now sleep before confirming it is still in place
                    if (j < nConfirmTries)
                    {
                        Thread.Sleep(nConfirmSleepMs);
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions other than IOException, such as access denied, skip the retries and
                // end the wait as a failure.
                success = false;
                errMsg = ex.Message;
            }
            finally
            {
                try
                {
                    // Reports the whole call's time, the fastest and slowest single open and the
                    // number of opens. For example, two locked tries followed by a success give
                    // OpenTries:3.
                    techyInfo = String.Format("PauseUntilFileComplete ReadAccessTotal:{0} MinOpenMs:{1:0} MaxOpenMs:{2:0} OpenTries:{3} (Inputs: nSleepMs:{4} tries:{5} bThrow:{6} nConfirmSleepMs:{7} nConfirmTries:{8}", fileCheckTime.DurationNoSpace, minMs, maxMs, totalTries, nSleepMs, tries, bThrow, nConfirmSleepMs, nConfirmTries);
                }
                catch (Exception ex)
                {
                    techyInfo = "Error formatting techy info: " + ex.Message;
                }
            }
            // With bThrow false, a timeout only returns false and leaves the caller to read
            // techyInfo.
            if (bThrow && !success)
            {
                throw new Exception("Error waiting for file " + errMsg);
            }
            return success;

        }

        /// <summary>
        /// Makes five attempts 100 ms apart, and the last failure is rethrown without logging.
        /// </summary>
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
                    {
                        throw;
                    }
                    Thread.Sleep(100);
                    continue; // retry
                }
                break;
            }
        }

        /// <summary>
        /// Retries the same way as the write: five attempts 100 ms apart, with the last failure
        /// rethrown.
        /// </summary>
        public static string ReadAllTextWithRetry(string filename)
        {
            string txt = "";
            for (int i = 0; i < 5; i++)
            {
                try
                {
                    txt = File.ReadAllText(filename);
                }
                catch
                {
                    if (i >= 4)
                    {
                        throw;
                    }
                    Thread.Sleep(100);
                    continue; // retry
                }
                break;
            }
            return txt;
        }

        /// <summary>
        /// Moves each file in the top level of fromFolder, not its subfolders, waiting on each file
        /// before copying and on its copy before deleting. The first failure stops the loop,
        /// leaving earlier files moved and the rest in place.
        /// </summary>
        public static int MoveFiles(string fromFolder, string toFolder, int sleepMs = 1000, int numberTries = 72000, int confirmSleepMs = 0, int confirmTries = 0)
        {
            int count = 0;
            try
            {
                foreach (var file in Directory.EnumerateFiles(fromFolder))
                {
                    if (file == null || !File.Exists(file))
                    {
                        throw new Exception(String.Format("Unable to move {0} to {1}. {0} does not exist.", file, fromFolder));
                    }
                    var targetPathAndFileName = Path.Combine(toFolder, Path.GetFileName(file));
                    PauseUntilFileComplete(file, sleepMs, numberTries, true, confirmSleepMs, confirmTries);
                    File.Copy(file, targetPathAndFileName, true);
                    PauseUntilFileComplete(targetPathAndFileName, sleepMs, numberTries, true, confirmSleepMs, confirmTries);
                    // count rises before the delete, once the copy is confirmed.
                    count += 1;
                    File.Delete(file);
                }
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }
            return count;
        }

        public static bool IsFile(string fileOrFolder)
        {
            var isFile = false;
            // GetAttributes throws for a path that does not exist, so this is not an existence
            // test.
            FileAttributes attrs = File.GetAttributes(fileOrFolder);
            if ((attrs & FileAttributes.Directory) == FileAttributes.Directory)
            {
                isFile = false;
            }
            else
            {
                isFile = true;
            }

            return isFile;
        }

        public static List<string> FindFilesWithExtensions(string sourceDirectory, List<string> extensions)
        {
            // The caller's list is changed in place and every dot is removed, so ".tar.gz" becomes
            // "targz".
            for (int i = 0; i < extensions.Count; i++)
            {
                extensions[i] = extensions[i].Replace(".", "");
            }
            // Only the top folder is searched, and only each file's last extension is compared,
            // lowercased, against the list as given. List entries must therefore be lowercase:
            // "PDF" never matches, and "a.tar.gz" is matched as "gz".
            return Directory.EnumerateFiles(sourceDirectory, "*.*").Where(file => file != null && extensions.Contains(Path.GetExtension(file).TrimStart('.').ToLower())).ToList();
        }

        #region FILE SECURITY
        public static string NormalizePath(string path)
        {
            // Uri needs an absolute path or URI. The result drops trailing separators and is
            // uppercase, so "C:\Data\" becomes "C:\DATA".
            return Path.GetFullPath(new Uri(path).LocalPath)
                       .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                       .ToUpperInvariant();
        }
        /// <summary>
        /// The full path must lie inside the root folder, ignoring case. The result is always true,
        /// and a failed check throws instead.
        /// </summary>
        public static bool ValidateSafePath(string path, string expectedRootpath)
        {
            if (!IsUnderRoot(path, expectedRootpath))
            {
                throw new Exception("Path " + path + " is not safe. Not in " + expectedRootpath);
            }
            return true;
        }

        private static bool IsUnderRoot(string path, string rootPath)
        {
            string fullPath = Path.GetFullPath(path);
            // The root gets exactly one trailing separator, so "C:\Data2\x" is not inside
            // "C:\Data", and the root folder is not inside itself.
            string fullRoot = Path.GetFullPath(rootPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return fullPath.StartsWith(fullRoot, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>  
        /// Verify that the file the user wants to read is in the expected directory  
        /// Otherwise it's most probably a file that's not attended for use  
        /// </summary>  
        /// <param name="path">Path to read</param>  
        /// <param name="expectedRootPath">Directory that contains allowed reads</param>  
        /// <returns>  
        /// Returns the file's bytes if path is fine  
        /// Throws exception if path is not in the expected directory  
        /// </returns>  
        public static byte[] SafeReadAllBytes(string path, string expectedRootPath)
        {
            // Same rule as ValidateSafePath.
            if (IsUnderRoot(path, expectedRootPath))
            {
                // Paths are resolved before the check, so "C:\Data\..\x" is judged as "C:\x".
                return File.ReadAllBytes(path);
            }
            throw new Exception("Path " + path + " is not safe-cannot read file into byte array. Not in " + expectedRootPath);
        }

        /// <summary>  
        /// Verify that the destination file is in the expected directory  
        /// Otherwise it's most probably a file that's not attended for use  
        /// </summary>  
        /// <param name="sourceFileName">File to copy</param>  
        /// <param name="destFileName">Path to check and copy to</param>  
        /// <param name="expectedRootPath">Directory that contains allowed writes</param>  
        public static void SafeFileCopy(string sourceFileName, string destFileName, string expectedRootPath)
        {
            // ValidateSafePath throws when the check fails, so the if only ever passes through.
            // The copy overwrites an existing destination.
            if (ValidateSafePath(destFileName, expectedRootPath))
            {
                File.Copy(sourceFileName, destFileName, true);
            }
        }

        public static void SafeFileDelete(string fileName, string expectedRootPath)
        {
            // For a path outside the root, the exception from ValidateSafePath propagates and
            // nothing is deleted.
            if (ValidateSafePath(fileName, expectedRootPath))
            {
                File.Delete(fileName);
            }
        }
        #endregion
    }
}
