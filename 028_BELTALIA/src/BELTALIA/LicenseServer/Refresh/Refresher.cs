using MelsaRia.Internal;
using MelsaRia.Internal.Licensing;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace BELTALIA.LicenseServer.Refresh
{
    /// <summary>
    /// Builds and removes the concurrent license files for product codes 100 through 119 in one
    /// server folder. Each product can have two files, one permanent and one temporary.
    /// </summary>
    public static class Refresher
    {
        /// <summary>
        /// Reports whether this machine holds a license server license and, if so, how many users
        /// it allows. Any exception is logged and treated as not set up, with nUsers left at 0.
        /// </summary>
        private static bool IsSetup(out int nUsers)
        {
            bool bYes = false;
            nUsers = 0;
            try
            {
                if (BeltaliaLM.LicServer_IsLicenseServer() == 1)
                {
                    bYes = true;
                    nUsers = BeltaliaLM.LicServer_GetNumUsersAllowed();
                }
            }
            catch (Exception ex)
            {
                bYes = false;
                axLogging.LogErrorMessage(ex);
            }
            return bYes;
        }

        /// <summary>
        /// Throws when this is not a license server. sFileNames lists only files that were actually
        /// written, so products that failed or have no license are never checked for later.
        /// </summary>
        public static void RefreshRoamingUserLicenses(string strServerPath, out List<string> sFileNames)
        {
            //delete and refresh all licenses that we have a mastered ampli for.
            sFileNames = new List<string>();

            int nUsers = 0;
            if (!IsSetup(out nUsers))
            {
                throw new Exception("Not running on a license server machine.  A license server license is required.");
            }

            // The delete loop uses the same 100 to 119 range, so the two loops must change
            // together.
            for (int nProd = 100; nProd < 120; nProd++)
            {
                if (BeltaliaLM.IsRoamable((LicProductCode)nProd))
                {
                    string sFn = "";
                    if (CreateUserLicenseFile(nProd, false, strServerPath, nUsers, out sFn)) { sFileNames.Insert(0, sFn); }

                    sFn = "";
                    if (CreateUserLicenseFile(nProd, true, strServerPath, nUsers, out sFn)) { sFileNames.Insert(0, sFn); }
                }
            }
        }

        /// <summary>
        /// Errors are logged, not thrown, so one locked file does not stop the loop over the other
        /// products.
        /// </summary>
        private static void DeleteUserLicenseFile(int nProductCode, bool bTemporary, string strServerPath)
        {
            try
            {
                // Quotes are stripped so that a path stored with surrounding quotes still maps to
                // the real folder.
                strServerPath = strServerPath.Replace("\"", "");  
                string sFn = BeltaliaLM.GetRoamFilename(strServerPath, bTemporary, nProductCode);
                
                if (File.Exists(sFn))
                {
                    File.Delete(sFn);
                    axLogging.LogInformationMessage(string.Format("Deleted old concurrent license {0}", sFn));
                }
            }
            catch (Exception ex)
            {
                axLogging.LogErrorMessage(ex);
            }
        }

        public static void DeleteRoamingUserLicenses(string strServerPath)
        {
            // When the old folder is gone there is nothing to delete.
            if (Directory.Exists(strServerPath) == false) { return; }

            for (int nProd = 100; nProd < 120; nProd++)
            {
                DeleteUserLicenseFile(nProd, false, strServerPath);
                DeleteUserLicenseFile(nProd, true, strServerPath);
            }
        }

        /// <summary>
        /// Returns true only when every step succeeded. On any failure the file is deleted, so no
        /// half-built license is left behind. Both handles are closed in finally on every path.
        /// Exceptions whose message mentions "server feature" are kept out of the error log.
        /// </summary>
        private static bool CreateUserLicenseFile(int nProductCode, bool bTemporary, string strServerPath, int nUsers, out string strFilename)
        {
            bool bYes = false;
            strFilename = "";
            IntPtr hFileLicense = IntPtr.Zero;
            IntPtr hTargetLicense = IntPtr.Zero;
            string strWarning = "";

            uint nControllerBits = 0;
            uint nControllerBits2 = 0;
            int nResult = 1;

            try
            {
                strServerPath = strServerPath.Replace("\"", "");
                strFilename = BeltaliaLM.GetRoamFilename(strServerPath, bTemporary, nProductCode);
                

                // Open the user's controller license (from the registry).

                if (!OpenControllerLicense(nProductCode, bTemporary, ref hFileLicense))
                {
                    // With no controller license for this product, any file left from an earlier
                    // run is removed, since nothing backs it now.
                    DeleteUserLicenseFile(nProductCode, bTemporary, strServerPath);
                    return false;
                }
                // Validate controller license. Needs to be server type of license.
                if (!ValidateControllerLicense(hFileLicense, out strWarning))
                {
                    nResult = 0;
                    if (hFileLicense != IntPtr.Zero)
                    {
                        BeltaliaLM.CloseLicenseFile(ref hFileLicense, string.Format("Controller license for product {0}", nProductCode));
                    }
                    // The license lacks server rights, or its expiry or machine check failed, so
                    // the old file is removed.
                    DeleteUserLicenseFile(nProductCode, bTemporary, strServerPath);                   
                    return false;
                }

                // Get bit data from license. Used later for XferNumericData when feature is created.
                if (nResult == 1) { nResult = BeltaliaLM.XferNumericDataRetry(hFileLicense, 0, 1, ref nControllerBits, "Controller bits"); }

                // Get permanent product numeric bits to be used for the concurrent license.
                if (nResult == 1 && bTemporary)
                {
                    // Retrieving bit data from the permanent license by using LIC_OPEN_SKIP_USER
                    // pointer so the files can be compared later. Used later for XferNumericData.
                    int n = 0;
                    uint uControllerBits = 0, uControllerBits2 = 0;
                    IntPtr hUserLicense = IntPtr.Zero;
                    IntPtr hTargetlicense = IntPtr.Zero;

                    // For a temporary file, the permanent license is opened with the user skipped.
                    // Its bit fields are OR-ed into the controller bits, so the temporary file
                    // carries the features of both.
                    LMOpenOptions opOpen;
                    BeltaliaLM.InitOpenOptions(out opOpen);
                    opOpen.nProductCode = (LicProductCode)nProductCode;
                    opOpen.bIsTemporary = false;
                    opOpen.eType = LicenseType.Registry;
                    opOpen.bSkipUser = true;
                    opOpen.bLicMgr = true;

                    n = BeltaliaLM.OpenLicenseEx(opOpen, out hUserLicense, out hTargetlicense);
                    if (n == 1)
                    {
                        n = BeltaliaLM.XferNumericDataRetry(hUserLicense, 0, 1, ref uControllerBits, "Perm bits");
                        n = BeltaliaLM.XferNumericDataRetry(hUserLicense, 0, 3, ref uControllerBits2, "Perm LS bits");
                    }
                    // Bits are merged only when the last read succeeded. A missing permanent
                    // license leaves the temporary bits as they are and does not change nResult.
                    if (n == 1) { nControllerBits |= uControllerBits; nControllerBits2 |= uControllerBits2; }

                    if (hUserLicense != IntPtr.Zero) { n = BeltaliaLM.CloseLicense(hUserLicense); hUserLicense = IntPtr.Zero; }
                }

                // Copy the license from the registry to the file
                string licenseMessage = string.Format("Controller license for product {0}", nProductCode);
                string filemessage = string.Format("New concurrent license for product {0}", nProductCode);

                // The file is written first and then reopened from disk, so the fields below are
                // set on the file copy and not on the registry license.
                if (nResult == 1) { nResult = BeltaliaLM.CopyLicenseToFileRetry(hFileLicense, strFilename, licenseMessage); }
                else if (File.Exists(strFilename)) { File.Delete(strFilename); }

                // Close controller license and open the file license
                BeltaliaLM.CloseLicenseFile(ref hFileLicense, licenseMessage);
                if (nResult == 1) { nResult = BeltaliaLM.OpenLicenseFileRetry(strFilename, out hTargetLicense, filemessage); }


                // Set the expiration date of the concurrent license to be a day out from now the plugin will refresh it later.
                if (nResult == 1)
                {
                    // Only month, day and year are passed. A file made at 13:00 therefore expires
                    // on the next calendar date, and the 1 am and 1 pm refreshes rewrite it before
                    // then.
                    DateTime dtExpiration = DateTime.Now.AddDays(1);
                    nResult = BeltaliaLM.SetExpirationDateRetry(hTargetLicense, dtExpiration.Month, dtExpiration.Day, dtExpiration.Year, filemessage);
                }

                {
                    // Set a string to indicate what expiration mode to use when this license is validated for use
                    StringBuilder strb = new StringBuilder("D");
                    nResult = BeltaliaLM.XferStringDataRetry(hTargetLicense, 1, 7, strb, filemessage + " ExpMode");

                    // Set the last modified date of the roaming license to the last modified date of the server directory
                    if (nResult == 1)
                    {
                        // The value stored is the folder's creation time in UTC, not its last
                        // write time.
                        DateTime lastModified = Directory.GetCreationTimeUtc(strServerPath.ToString());
                        nResult = BeltaliaLM.SetDirDateTimeRetry(hTargetLicense, lastModified, filemessage);
                    }

                    // Create numeric data/string data based off of controller license.
                    if (nResult == 1)
                    {
                        // Set the license to be a server/controller license
                        uint CONTROLLER_BITS = 0;
                        BeltaliaLM.zpp_bitset(ref CONTROLLER_BITS, 0);
                        nResult = BeltaliaLM.XferNumericDataRetry(hTargetLicense, 1, 4, ref CONTROLLER_BITS, filemessage + " Features");
                    }

                    if (nResult == 1)
                    {
                        // Number of users plus a capped allowance for stale roaming users
                        int nInUseUsers = 0;
                        BeltaliaLM.GetStaleRoamingUserCount(nProductCode, bTemporary, true, out nInUseUsers);

                        // The stale allowance is at most twice the licensed users and never more
                        // than 25. With 5 users and 14 stale, 14 is capped to 10, giving a count
                        // of 15. With 20 users and 40 stale, the allowance is capped to 25, giving
                        // 45. With 0 users the allowance is 0.
                        if (nInUseUsers > nUsers * 2) { nInUseUsers = nUsers * 2; }
                        if (nInUseUsers > 25) { nInUseUsers = 25; }
                        uint nCount = (uint)nUsers + (uint)nInUseUsers;

                        // Count and limit are written with the same value.
                        nResult = BeltaliaLM.XferNumericDataRetry(hTargetLicense, 1, 9, ref nCount, filemessage + " Count");
                        nResult = BeltaliaLM.XferNumericDataRetry(hTargetLicense, 1, 10, ref nCount, filemessage + " Limit");
                    }

                    // Copy product numeric bits and string bits to the concurrent license.
                    if (nResult == 1)
                    {
                        nResult = BeltaliaLM.XferNumericDataRetry(hTargetLicense, 1, 1, ref nControllerBits, filemessage + " Merged Bits");
                        nResult = BeltaliaLM.XferNumericDataRetry(hTargetLicense, 1, 3, ref nControllerBits2, filemessage + " Merged Bits 2");
                    }

                    // Do a quick check for the AMPLM version for future reference.
                    if (nResult == 1)
                    {
                        StringBuilder sVerBuf = new StringBuilder();
                        // If the version cannot be read, the field is skipped and the file still
                        // counts as created.
                        if (BeltaliaLM.GetVersion(sVerBuf) == 1)
                        {
                            nResult = BeltaliaLM.XferStringDataRetry(hTargetLicense, 1, 10, sVerBuf, filemessage + " AMPLM Version");
                        }
                    }

                    if (nResult == 1)
                    {
                        axLogging.LogInformationMessage(string.Format("Concurrent license, {0}, created.", strFilename));
                        bYes = true;
                    }
                    else
                    {
                        // clean up anything we created
                        if (File.Exists(strFilename)) { File.Delete(strFilename); }

                        // Throw exception with string from LM.
                        throw new Exception(BeltaliaLM.GetErrorText());
                    }
                }
            }
            catch (Exception ex)
            {
                StringBuilder sb = new StringBuilder();
                sb.AppendFormat("Error creating concurrent license file. {3}\n\nProduct:{0}\nServer path:{1}\nFilename:{2}\nVersion:{4}", nProductCode, strServerPath, strFilename, ex.Message, System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());
                // The "server feature" messages come from ValidateControllerLicense's throws.
                if (ex.Message.ToLower().Contains("server feature") == false)
                {
                    axLogging.LogErrorMessage(sb.ToString());
                }
            }
            finally
            {
                // Close File License and Open License
                if (hFileLicense != IntPtr.Zero) { BeltaliaLM.CloseLicenseFile(ref hFileLicense, string.Format("Controller license for product {0}", nProductCode)); }
                if (hTargetLicense != IntPtr.Zero) { BeltaliaLM.CloseLicenseFile(ref hTargetLicense, string.Format("Concurrent license for product {0}", nProductCode)); }

                try
                {
                    // This removes a partial file when an exception skipped the deletes above. A
                    // failure here is logged and never thrown.
                    if (bYes == false && File.Exists(strFilename)) { File.Delete(strFilename); }
                }
                catch (Exception ex)
                {
                    axLogging.LogErrorMessage(string.Format("Unable to delete invalid concurrent license. {0} {1}", ex.ToString(), strFilename));
                }
            }

            return bYes;
        }

        /// <summary>
        /// Opens the temporary or permanent controller license from the registry. It returns false
        /// without throwing only when the open fails with error 15. Any other error throws with the
        /// license manager's text.
        /// </summary>
        private static bool OpenControllerLicense(int nProductCode, bool bTemporary, ref IntPtr hFileLicense)
        {
            int nResult = 1;
            hFileLicense = IntPtr.Zero;

            // Open controller license, bias mode, don't skip user
            if (nResult == 1)
            {
                int nTemp = Convert.ToInt32(bTemporary);
                nResult = BeltaliaLM.OpenLicenseInRegistryEx(nProductCode, nTemp, out hFileLicense);
            }
            if (nResult != 1)
            {
                int nError = BeltaliaLM.LMGetLastError();
                if (nError != 15) { throw new Exception(string.Format("Error opening license for product, {0}. {1}", nProductCode, BeltaliaLM.GetErrorText(nError))); }
            }
            return (nResult == 1);
        }

        /// <summary>
        /// Passes when the license has the server feature, or is an internal temporary,
        /// non-transfer license that authorization marks as a server license. Expiry and machine
        /// checks must then pass as well. A failure with last error 1 returns false; any other
        /// error throws.
        /// </summary>
        private static bool ValidateControllerLicense(IntPtr hFileLicense, out string warning)
        {
            int nResult = 1;
            warning = null;

            if (nResult == 1) { nResult = BeltaliaLM.IsServerLicense(hFileLicense); }

            // Check if this is an internal temporary license before checking for authorization to act as a license server.
            // Cannot create AMPLI file without this test if license is an internal temporary license.
            if (nResult != 1)
            {
                if (BeltaliaLM.IsInternalTemporary(hFileLicense) && BeltaliaLM.IsTransferLicense(hFileLicense) == false)
                {
                    BeltaliaLMAuthorization strTmp;

                    BeltaliaLM.BeltaliaLMAuthorization(hFileLicense, out strTmp);

                    // This is how the Authorization function determines if the license is authorized for server use
                    if (strTmp.bIsServerLicense) { nResult = 1; }
                }
            }

            if (nResult != 1) { warning = "License does not have the server feature."; }

            // validate the expiration date
            if (nResult == 1) { nResult = BeltaliaLM.ValidateExpirationDate(hFileLicense); }

            // check to ensure this machine is registered for the license
            if (nResult == 1) { nResult = BeltaliaLM.ValidateMachine(hFileLicense, 1); }

            if (nResult != 1)
            {
                int nError = BeltaliaLM.LMGetLastError();
                if (nError != 1) { throw new Exception(string.Format("License does not have the server feature. {0}", BeltaliaLM.GetErrorText(nError))); }
            }
            return (nResult == 1);
        }
    }
}
