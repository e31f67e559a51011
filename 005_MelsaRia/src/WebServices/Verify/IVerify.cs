/*
 * Declares a client contract for a remote verification service. Callers set the logger, license
 * and server URL through write-only properties. They then either verify an item in one call or
 * start it to get a VerifyContext that the cancel and result calls take afterwards. It extends
 * IVerifyLogger, so an implementation is also a logger.
 */
using AmpVerifer.Interfaces;

namespace MelsaRia.WebServices.Verify
{
    public interface IVerify : IVerifyLogger
    {
        /// <summary>
        /// Write-only, like License and ServerUrl, so these cannot be read back through the
        /// interface.
        /// </summary>
        IVerifyLogger Logger { set; }

        VerifyLicense License { set; }

        int MaxRetries { get; set; }

        int WaitBetweenRetriesMs { get; set; }

        string ServerUrl { set; }

        string NewItemBatch { get; }

        /// <summary> First checkpoint after Open is you're licensed to use SDK. </summary>
        bool SDKIsLicensed { get; }

        string PrimaryDistributedLicenseFolder { get; set; }
        string SecondaryDistributedLicenseFolder { get; set; }

        int DefaultConnectionLimit { get; set; }

        void OverrideCertificateErrors();

        PingResult Ping();

        string Health();

        TestResult Test(TestParms p);

        bool IsHealthy();

        VerifyResult VerifyItem(VerifyItemData item, VerifyOptions options);

        VerifyContext StartVerifyItem(VerifyItemData item, VerifyOptions options);

        VerifyReturnCode CancelItem(VerifyContext context);

        VerifyReturnCode CancelItems(VerifyContext context);

        VerifyResult ItemResult(VerifyContext context);

        VerifyResults ItemsResults(VerifyContext context);

        /// <summary>
        /// Takes a folder and returns an IVerifyLogger, unlike the write-only Logger setter.
        /// </summary>
        IVerifyLogger UseFileLogger(string folder);
    }
}
