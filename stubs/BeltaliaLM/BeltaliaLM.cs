// Stand-in for BeltaliaLM: the wrapper over the native licence manager (ampLM) and the Windows
// registry that holds the licences and the licence-server paths. Neither exists here, so this
// stand-in ALWAYS refuses: this machine is no licence server, no licence opens (nothing to copy),
// and every licence handle is invalid. The server paths come from the appSettings keys
// BeltaliaLM.ServerPath / BeltaliaLM.ServerPath2 of the program's config in place of the registry.
using System;
using System.Configuration;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;

[assembly: InternalsVisibleTo("BELTALIA License Server")]
[assembly: InternalsVisibleTo("BELTALIA.LicenseServer.Tests")]

namespace MelsaRia.Internal.Licensing
{
    /// <summary>What the authorization of a licence grants; never a server licence here.</summary>
    internal struct BeltaliaLMAuthorization
    {
        internal bool bIsServerLicense;
    }

    internal static class BeltaliaLM
    {
        private const int ErrNoLicense = 15;
        private const int ErrInvalidHandle = (int)LicResult.Invalid_LFHANDLE;
        private const string PathKey = "BeltaliaLM.ServerPath";
        private const string PathKey2 = "BeltaliaLM.ServerPath2";

        private static int m_nLastError = 0;

        private static int Fail(int nError) { m_nLastError = nError; return 0; }

        public static void LicServer_Reset() { m_nLastError = 0; }

        public static int LicServer_IsLicenseServer() { return Fail((int)LicResult.ServerLicenseRequired); }

        public static int LicServer_GetNumUsersAllowed() { return 0; }

        public static string GetServerPath() { return ReadPath(PathKey); }

        public static string GetServerPath2() { return ReadPath(PathKey2); }

        private static string ReadPath(string sKey)
        {
            ConfigurationManager.RefreshSection("appSettings");
            string sPath = ConfigurationManager.AppSettings[sKey];
            if (string.IsNullOrEmpty(sPath)) { return ""; }
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sPath);
        }

        public static void SetServerPathForAdmin(string sPath)
        {
            ExeConfigurationFileMap map = new ExeConfigurationFileMap { ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile };
            Configuration config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            config.AppSettings.Settings.Remove(PathKey);
            config.AppSettings.Settings.Add(PathKey, sPath);
            config.Save(ConfigurationSaveMode.Modified);
        }

        /// <summary>No licence manager database exists, so its modification time cannot be read.</summary>
        public static int LMGetLicMgrLastModified(out int nDate, out int nTime)
        {
            nDate = 0; nTime = 0;
            return Fail((int)LicResult.Registry);
        }

        public static bool IsRoamable(LicProductCode nProductCode) { return Enum.IsDefined(typeof(LicProductCode), nProductCode); }

        public static string GetRoamFilename(string sServerPath, bool bTemporary, int nProductCode)
        {
            return Path.Combine(sServerPath, string.Format("{0}{1}.ampli", nProductCode, bTemporary ? "T" : ""));
        }

        public static void InitOpenOptions(out LMOpenOptions opOpen) { opOpen = new LMOpenOptions(); }

        public static int OpenLicenseInRegistryEx(int nProductCode, int nTemporary, out IntPtr hLicense)
        {
            hLicense = IntPtr.Zero;
            return Fail(ErrNoLicense);
        }

        public static int OpenLicenseEx(LMOpenOptions opOpen, out IntPtr hLicense, out IntPtr hTarget)
        {
            hLicense = IntPtr.Zero; hTarget = IntPtr.Zero;
            return Fail(ErrNoLicense);
        }

        public static int OpenLicenseFileRetry(string sFilename, out IntPtr hLicense, string sMessage)
        {
            hLicense = IntPtr.Zero;
            return Fail(ErrNoLicense);
        }

        public static int CloseLicense(IntPtr hLicense) { return Fail(ErrInvalidHandle); }

        public static void CloseLicenseFile(ref IntPtr hLicense, string sMessage) { hLicense = IntPtr.Zero; }

        public static int CopyLicenseToFileRetry(IntPtr hLicense, string sFilename, string sMessage) { return Fail(ErrInvalidHandle); }

        public static int XferNumericDataRetry(IntPtr hLicense, int nDirection, int nIndex, ref uint nValue, string sMessage) { return Fail(ErrInvalidHandle); }

        public static int XferStringDataRetry(IntPtr hLicense, int nDirection, int nIndex, StringBuilder sValue, string sMessage) { return Fail(ErrInvalidHandle); }

        public static int SetExpirationDateRetry(IntPtr hLicense, int nMonth, int nDay, int nYear, string sMessage) { return Fail(ErrInvalidHandle); }

        public static int SetDirDateTimeRetry(IntPtr hLicense, DateTime dt, string sMessage) { return Fail(ErrInvalidHandle); }

        public static int IsServerLicense(IntPtr hLicense) { return Fail(ErrInvalidHandle); }

        public static bool IsInternalTemporary(IntPtr hLicense) { return false; }

        public static bool IsTransferLicense(IntPtr hLicense) { return false; }

        public static void BeltaliaLMAuthorization(IntPtr hLicense, out global::MelsaRia.Internal.Licensing.BeltaliaLMAuthorization auth)
        {
            auth = new global::MelsaRia.Internal.Licensing.BeltaliaLMAuthorization();
        }

        public static int ValidateExpirationDate(IntPtr hLicense) { return Fail(ErrInvalidHandle); }

        public static int ValidateMachine(IntPtr hLicense, int nFlags) { return Fail(ErrInvalidHandle); }

        /// <summary>No roaming user is tracked, so none is stale.</summary>
        public static void GetStaleRoamingUserCount(int nProductCode, bool bTemporary, bool bIncludeInUse, out int nCount) { nCount = 0; }

        public static void zpp_bitset(ref uint nBits, int nBit) { nBits |= 1u << nBit; }

        public static int GetVersion(StringBuilder sVersion)
        {
            sVersion.Append(typeof(BeltaliaLM).Assembly.GetName().Version);
            return 1;
        }

        public static int LMGetLastError() { return m_nLastError; }

        public static string GetErrorText() { return GetErrorText(m_nLastError); }

        public static string GetErrorText(int nError)
        {
            switch (nError)
            {
                case 0: return "";
                case ErrNoLicense: return "No license is installed for this product.";
                case ErrInvalidHandle: return "Invalid license handle.";
                default: return string.Format("License manager error {0} ({1}).", nError, (LicResult)nError);
            }
        }
    }
}
