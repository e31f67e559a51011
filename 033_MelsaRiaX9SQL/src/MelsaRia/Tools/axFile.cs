/*
 * Static helpers that copy, move, delete, read and write files, retrying when the file is busy.
 * Most of them call PauseUntilFileComplete, which treats a file as ready once it can be opened for
 * exclusive reading. The copy and move helpers wait this way before and after copying. Failures
 * are logged through axLogging and rethrown.
 */
using System;
using System.IO;
using System.Threading;
using MelsaRia.Internal;

namespace MelsaRia.Tools
{
    public static class axFile
    {
        /// <summary>
        /// Renames the source to "&lt;name&gt;.tmp" in its own folder, copies that to
        /// "&lt;name&gt;.tmp" in the target folder, and renames it there to the final name. Path
        /// comparisons ignore case.
        /// </summary>
        public static string MoveFileUsingTemp(string strFileName, string strTargetDir, bool bOverwrite = false)
        {
            string fileName = Path.GetFileName(strFileName);
            string tmpFileName = fileName + ".tmp";
            string tmpFromSource = strFileName + ".tmp";

            string tmpFile = Path.Combine(strTargetDir, tmpFileName);
            string finalFile = Path.Combine(strTargetDir, fileName);

            // Removes a leftover source .tmp and an existing target file. The target is kept when
            // it is the source itself. Without this, File.Move throws if the final file already
            // exists.
            if(bOverwrite)
            {
                File.Delete(tmpFromSource);
                if (finalFile.ToUpper() != strFileName.ToUpper())
                    File.Delete(finalFile);
            }

            File.Move(strFileName, tmpFromSource);

            // When the source already sits in the target folder, both .tmp paths match, so the
            // copy is skipped and the next Move renames the file back. The following Delete then
            // finds no file.
            if (tmpFromSource.ToUpper()!=tmpFile.ToUpper())
            {
                File.Copy(tmpFromSource, tmpFile, true);
            }
            File.Move(tmpFile, finalFile);
            File.Delete(tmpFromSource);
            return finalFile;
        }

        public static string CopyFile(string strFileName, string strTargetDir)
        {
            string strTargetFile = "";

            try
            {
                strTargetFile = Path.Combine(strTargetDir, Path.GetFileName(strFileName));
                File.Copy(strFileName, strTargetFile, true);
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }

            return strTargetFile;
        }
        public static string CopyFileAndRename(string strFileName, string strNewFileName, int ms = 1000)
        {
            try
            {
                File.Copy(strFileName, strNewFileName, true);
                // ms is the sleep between each of up to 180 open attempts per pass, so the default
                // 1000 waits up to about 3 minutes per pass, over 6 passes.
                PauseUntilFileComplete(strNewFileName, ms);
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                throw;
            }

            return strNewFileName;
        }
        /// <summary>
        /// Deletes the source only after both the source and the copy open exclusively. With the
        /// defaults, each wait may try 20*60*60 = 72000 times at 1000 ms, up to 20 hours.
        /// </summary>
        public static string MoveFile(string strFileName, string strTargetDir, int nSleepMs = 1000, int tries = 20*60*60, int nConfirmSleepMs = 0, int nConfirmTries = 0)
        {
            string strTargetFile = "";
            string step = "Before Copy";
            try
            {
                strTargetFile = Path.Combine(strTargetDir, Path.GetFileName(strFileName));

                if (!File.Exists(strFileName))
                {
                    throw new Exception(string.Format("Unable to move {0} to {1}. {0} does not exist.", strFileName, strTargetFile));
                }
                PauseUntilFileComplete(strFileName, nSleepMs, tries, true, nConfirmSleepMs, nConfirmTries);
                step = "Copy";
                File.Copy(strFileName, strTargetFile, true);
                step = "After Copy and Before Delete";
                PauseUntilFileComplete(strTargetFile, nSleepMs, tries, true, nConfirmSleepMs, nConfirmTries);
                step = "Delete";
                File.Delete(strFileName);
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
                // The wrapper names the last step reached, so a missing source or an unready
                // source reports "Before Copy".
                throw new Exception(string.Format("Error moving file in the {0} step", step), ex);
            }

            return strTargetFile;
        }

        /// <summary>
        /// returns true if file can be opened for reading exclusively
        /// </summary>
        /// <param name="strFileName"></param>
        /// <returns></returns>
        public static bool IsAccessible(string strFileName, out string msg)
        {
            msg = "";
            bool bIsAccessible = true;
            try
            {
                // Makes one open attempt per pass over 6 passes 10 ms apart. Any failed pass makes
                // the result false, with that error's message.
                PauseUntilFileComplete(strFileName, 0, 1, true, 10, 5);
            }
            catch (Exception ex)
            {
                bIsAccessible = false;
                msg = ex.Message;
            }

            return bIsAccessible;
        }

        public static string MoveFileAndRename(string strFileName, string strNewFileName, int sleepMs = 200, int readyTries = 10)
        {
            try
            {
                if (!File.Exists(strFileName))
                {
                    throw new Exception(string.Format("Unable to move {0} to {1}. {0} does not exist.", strFileName, strNewFileName));
                }
                // With 200 ms and 10 tries, each pass waits up to about 2 seconds. The default 5
                // confirm tries give 6 passes.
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
        public static void DeleteFile(string strFileName)
        {
            // Makes three attempts 100 ms apart. Only the third failure is logged and rethrown.
            for (int ii = 0; ii < 3; ii++)
            {
                try
                {
                    System.IO.File.Delete(strFileName);
                    break;
                }
                catch (Exception ex)
                {
                    if (ii < 2)
                    {
                        Thread.Sleep(100);
                        continue;
                    }
                    axLogging.LogErrorMessage(ex);
                    throw;
                }
            }
        }
        /// <summary>
        /// Makes up to ten open attempts with 100 ms sleeps between them. The caller owns and must
        /// dispose the returned reader.
        /// </summary>
        public static StreamReader GetStreamReader(string strFileName)
        {
            StreamReader sr = null;
            // 1 sec max
            for (int ii = 0; ii < 10; ii++)
            {
                try
                {
                    sr = new StreamReader(strFileName);
                    break;
                }
                catch (Exception ex)
                {
                    if (ii < 9)
                    {
                        Thread.Sleep(100);
                        continue;
                    }
                    axLogging.LogErrorMessage(ex);
                    throw;
                }
            }
            return sr;
        }

        /// <summary>
        /// Returns true when the file opened with FileShare.None on every pass. Each pass retries
        /// up to tries times, sleeping nSleepMs after each IOException. Other exceptions end the
        /// wait at once.
        /// </summary>
        public static bool PauseUntilFileComplete(string strFileName, int nSleepMs = 1000, int tries = 180, bool bThrow = true, int nConfirmSleepMs = 10, int nConfirmTries = 5)
        {
            bool bLocked = true;
            string msg = "";
            try
            {
                bool isFileThere = true;
                // Runs up to nConfirmTries + 1 passes, so 0 still checks once. A failed pass ends
                // the check.
                for (int ii = 0; ii <= nConfirmTries; ii++)
                {
                    Stream fs = null;
                    for (int kk = 0; kk < tries; kk++)
                    {
                        try
                        {
                            FileStream inputStream = System.IO.File.Open(strFileName, FileMode.Open, FileAccess.Read, FileShare.None);
                            fs = inputStream;
                            if (fs != null)
                                break;
                            if (kk > 0 && kk % 100 == 0)
                            {
                                if (!System.IO.File.Exists(strFileName))
                                {
                                    // no file to lock..
                                    isFileThere = false;
                                    break;
                                }
                            }
                            Thread.Sleep(nSleepMs);
                        }
                        catch (IOException ex)
                        {
                            msg = ex.Message;
                            Thread.Sleep(nSleepMs);
                        }
                    }
                    // A pass that never opened the file fails the whole check, even if earlier
                    // passes succeeded.
                    if (fs == null)
                    {
                        bLocked = false;
                        break;
                    }
                    else
                    {
                        bLocked = true;
                        fs.Close();
                    }
                    if (!isFileThere)
                    {
                        // no file to lock..
                        break;
                    }
                    if (ii < nConfirmTries)
                    {
                        Thread.Sleep(nConfirmSleepMs);
                    }
                }
            }
            catch (Exception ex)
            {
                bLocked = false;
                msg = ex.Message;
            }

            // The thrown message carries the last IOException text, so callers see why the file
            // stayed locked.
            if (bThrow && !bLocked)
            {
                throw new Exception("Error waiting for file " + msg);
            }

            return bLocked;
        }

        public static void WriteAllTextWithRetry(string filename, string data)
        {
            // Makes five attempts with four 100 ms sleeps. The last failure is rethrown without
            // logging, as in ReadAllTextWithRetry.
            for (int ii = 0; ii < 5; ii++)
            {

                try
                {
                    System.IO.File.WriteAllText(filename, data);
                    break;
                }
                catch
                {
                    if (ii >= 4)
                    {
                        throw;
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                }
            }
        }

        public static string ReadAllTextWithRetry(string filename)
        {
            string text = "";
            for (int ii =  0; ii < 5; ii++)
            {

                try
                {
                    text = System.IO.File.ReadAllText(filename);
                    break;
                }
                catch
                {
                    if (ii >= 4)
                    {
                        throw;
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                }
            }

            return text;
        }
    }
}
