/*
 * Internal helpers for the X9Lib wrapper, plus a few public utilities that work on whole files or
 * on process state. GetMethodName and GetExecutingDirectory feed the logging in the other parts.
 * VerifyCreditImagesExistIfRequired puts the credit image files in WorkingDirectory before
 * conversions, and RefreshLicense stores the license folders that later license queries use.
 * PrependLine and RemoveFirstLine rewrite a file through a native helper, first renaming the input
 * to a timestamped file when the result is to replace it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;

using MelsaRia.Internal.Extensions;
using MelsaRia.X9Lib.Native;

namespace MelsaRia.X9Lib
{
    public partial class X9Lib
    {
        /// <summary>
        /// Walks the current stack outward and returns the first method whose name contains none of
        /// Start, Finish, Parameter, GetMethodName or Log, or an empty string. For the chain
        /// WriteReturnItem, ValidateReturnReason, LogToFileAsError, LogToFile it gives
        /// "ValidateReturnReason". Operations whose own names contain one of these words, such as
        /// LogMessage, are skipped as well.
        /// </summary>
        internal string GetMethodName()
        {
            var methodName = "";
            foreach (var frame in new StackTrace().GetFrames())
            {
                var name = frame.GetMethod().Name;
                if (!name.Contains("Start")
                    && !name.Contains("Finish")
                    && !name.Contains("Parameter")
                    && !name.Contains("GetMethodName")
                    && !name.Contains("Log"))
                {
                    methodName = name;
                    break;
                }
            }
            return methodName;
        }

        /// <summary>
        /// Folder of this assembly. Finish names it in missing-DLL hints, and CopyCreditImage
        /// searches the same folder.
        /// </summary>
        internal string GetExecutingDirectory()
        {
            return Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
        }

        /// <summary>
        /// <para>parse an account string into three separate fields</para>
        /// </summary>
        /// <param name="auxOnUs"></param>
        /// <param name="onUs"></param>
        /// <param name="account"></param>
        /// <param name="checknum"></param>
        /// <param name="transcode"></param>
        public X9Result ParseAccountCheckTrans(string auxOnUs, string onUs, out string account, out string checknum, out string transcode)
        {
            // Splits on-us fields into account, check number and transaction code through the
            // native parser. Only the plain Start runs, so no working folder is needed. The native
            // call takes onUs before auxOnUs.
            account = "";
            checknum = "";
            transcode = "";

            var rc = X9Result.Success;
            try
            {
                rc = Start();
                if (rc != X9Result.Success)
                {
                    Finish(null, ref rc);
                    return rc;
                }

                int attempt = 0;
                while (OkToAttemptMethod(ref attempt, rc, nameof(ParseAccountCheckTrans), nameof(oNative.ax9AccountCheckTransParse)))
                {
                    rc = (X9Result)oNative.ax9AccountCheckTransParse(onUs, auxOnUs, ref account, ref checknum, ref transcode);
                }
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }

            Finish(null, ref rc);
            return rc;
        }

        /// <summary>
        /// Lists the module names loaded in this process. With ampOnly, names containing system,
        /// framework, microsoft, mscorlib or winsxs, in any case, are skipped, so mscorlib.dll is
        /// left out. On error the names gathered so far are returned.
        /// </summary>
        public string[] CurrentModules(bool ampOnly)
        {
            var rc = 0;
            var dlls = new List<string>();
            try
            {
                var allModules = ProcessEx.CurrentModules(Process.GetCurrentProcess());
                foreach (var module in allModules)
                {
                    if ((module.ModuleName.ToLower().Contains("system") ||
                        module.ModuleName.ToLower().Contains("framework") ||
                        module.ModuleName.ToLower().Contains("microsoft") ||
                        module.ModuleName.ToLower().Contains("mscorlib") ||
                        module.ModuleName.ToLower().Contains("winsxs")
                        ) && ampOnly)
                    {
                        continue;
                    }
                    dlls.Add(module.ModuleName);
                }

            }
            catch (Exception exception)
            {
                HandleException(exception, ref rc);
            }
            return dlls.ToArray();
        }

        /// <summary>
        /// When the destination Record 61 format has credit images, both images must be in
        /// WorkingDirectory, copied from the assembly folder if needed. A missing source file
        /// becomes FileOrDirDoesNotExist with an error log line.
        /// </summary>
        X9Result VerifyCreditImagesExistIfRequired()
        {
            var rc = X9Result.Success;
            try
            {
                if (oNative.FormatHasCreditImages(VersionDestRecord61))
                {
                    CopyCreditImage(FrontCreditImageFilename);
                    CopyCreditImage(BackCreditImageFilename);
                }

                // File.Create replaces any existing file of that name with an empty one, including
                // images copied just above.
                if (AddCreditImageRecordsWithNoImages == 1)
                {
                    // If the user wants to add 61 records without images, we need to create empty credit images to allow
                    // 61 records to be added that otherwise wouldn't be added (see PICAlternate() in Convert937ToPIC.c).
                    CreateEmptyFile(Path.Combine(WorkingDirectory, FrontCreditImageFilename));
                    CreateEmptyFile(Path.Combine(WorkingDirectory, BackCreditImageFilename));
                }
            }
            catch (Exception ex)
            {
                rc = X9Result.FileOrDirDoesNotExist;
                LogToFileAsError(null, $"Error in locating credit front and/or back images. {ex.Message}");
            }
            return rc;
        }

        private static void CreateEmptyFile(string filename)
        {
            File.Create(filename).Dispose();
        }

        /// <summary>
        /// Copies only when the working copy is absent, so an image already in WorkingDirectory is
        /// kept. Throws FileNotFoundException when the assembly folder lacks the image.
        /// </summary>
        private void CopyCreditImage(string creditImageFilename)
        {
            if (oNative.FormatHasCreditImages(VersionDestRecord61))
            {
                var localCreditImageFilename = Path.Combine(WorkingDirectory, creditImageFilename);
                if (!File.Exists(localCreditImageFilename))
                {
                    var nativeCreditImageFilename = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), creditImageFilename);
                    if (!File.Exists(nativeCreditImageFilename))
                    {
                        throw new FileNotFoundException($"The credit image {nativeCreditImageFilename} does not exist. Copy the credit image to this location and try the operation again.");
                    }
                    else
                    {
                        File.Copy(nativeCreditImageFilename, localCreditImageFilename);
                    }
                }
            }

        }
        #region  Private Functions

        /// <summary>
        /// The folders are stored before the native refresh, so they are kept even if the refresh
        /// fails or throws.
        /// </summary>
        public X9Result RefreshLicense(string primaryFolder, string secondaryFolder)
        {
            var rc = X9Result.Success;
            try
            {
                PrimaryFolder = primaryFolder;
                SecondaryFolder = secondaryFolder;

                rc = (X9Result) oNative.ampRefreshLicense(PrimaryFolder, SecondaryFolder);
            }
            catch (Exception ex)
            {
                HandleException(ex, ref rc);
            }
            return rc;
        }

        #endregion

        /// <summary>
        /// Writes lineToPrepend, plus a carriage return, ahead of the file content. Without
        /// DestinationFile the result replaces the input: the input is first renamed through
        /// CreateTempFile, and the native helper writes the original name from that copy. The file
        /// named by fileName at the time of the native call is then deleted; when DestinationFile
        /// is set, that is the input itself.
        /// </summary>
        public X9Result PrependLine(string fileName, string lineToPrepend)
        {
            var rc = X9Result.Success;
            var destFile = string.Empty;
            if (string.IsNullOrWhiteSpace(fileName))
            {
                LogToFileAsError(null, "input filename must be specified.");
                return X9Result.InvalidArgument;
            }

            if (!File.Exists(fileName))
            {
                LogToFileAsError(null, "input filename must exist.");
                return X9Result.FileOrDirDoesNotExist;
            }

            if (string.IsNullOrWhiteSpace(lineToPrepend))
            {
                LogToFileAsError(null, "line to prepend must be specified.");
                return X9Result.InvalidArgument;
            }

            if (string.IsNullOrWhiteSpace(DestinationFile))
            {
                // Overwrite the input file
                destFile = fileName;
            }
            else
            {
                // Write to a new file
                destFile = DestinationFile;
            }
            try
            {
                if (destFile == fileName)
                {
                    // After this, fileName points to the renamed copy and destFile still holds the
                    // original name.
                    fileName = CreateTempFile(fileName);
                }

                lineToPrepend = $"{lineToPrepend}\x0D";
                oNative.PrependLine(fileName, destFile, lineToPrepend);
                File.Delete(fileName);
            }
            catch (Exception ex)
            {
                rc = X9Result.Error;
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Same rename, write and delete sequence as PrependLine, with the native helper dropping
        /// the first line instead.
        /// </summary>
        public X9Result RemoveFirstLine(string fileName)
        {
            var rc = X9Result.Success;
            var destFile = string.Empty;
            if (string.IsNullOrWhiteSpace(fileName))
            {
                LogToFileAsError(null, "input filename must be specified.");
                return X9Result.InvalidArgument;
            }

            if (!File.Exists(fileName))
            {
                LogToFileAsError(null, "input filename must exist.");
                return X9Result.FileOrDirDoesNotExist;
            }

            if (string.IsNullOrWhiteSpace(DestinationFile))
            {
                // Overwrite the input file
                destFile = fileName;
            }
            else
            {
                // Write to a new file
                destFile = DestinationFile;
            }
            try
            {
                if (destFile == fileName)
                {
                    fileName = CreateTempFile(fileName);
                }

                oNative.RemoveFirstLine(fileName, destFile);
                File.Delete(fileName);
            }
            catch (Exception ex)
            {
                rc = X9Result.Error;
                HandleException(ex, ref rc);
            }
            return rc;
        }

        /// <summary>
        /// Renames the file in its own folder using TemplateFilename, so data.937 becomes
        /// data_&lt;timestamp&gt;.937, and returns the new path.
        /// </summary>
        private string CreateTempFile(string fileName)
        {
            var newName = Path.Combine(Path.GetDirectoryName(fileName), string.Format(TemplateFilename, Path.GetFileNameWithoutExtension(fileName), DateTime.Now, Path.GetExtension(fileName)));
            File.Move(fileName, newName);
            return newName;
        }

        /// <summary>
        /// Converts, then converts back to check the round trip. A mismatch is handled as an error,
        /// but the converted array is still returned; the result is null only if the native
        /// conversion itself throws.
        /// </summary>
        internal char[] ASCII_to_EBCDIC(string ascii)
        {
            char[] ret = null;
            try
            {
                ret = oNative.ASCII_to_EBCDIC(ascii);
                var verify = oNative.EBCDIC_to_ASCII(ret);
                if (ascii != verify)
                {
                    throw new Exception("Error converting " + ascii + " to EBCDIC. The input string " + ascii + " doesn't match the verification " + verify);
                }
            }
            catch (Exception ex)
            {
                var rc = X9Result.Error;
                HandleException(ex, ref rc);
            }
            return ret;
        }

    }
}
