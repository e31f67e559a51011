using ElroRia.Data.DataAccess;
using ElroRia.Data.Models;
using ElroRia.Data.Types;
using MelsaRia.Tools;
using System;

namespace ElroRia.Data
{
    #region Enums

    /// <summary>
    /// Information to log now or store in member data iLogEntry for later
    /// </summary>
    public enum LogType
    {
        /// <summary>
        /// Items informational only
        /// </summary>
        Information,
        /// <summary>
        /// Items with potential errors
        /// </summary>
        Warning,
        /// <summary>
        /// Items with definite errors
        /// </summary>
        Error,
        /// <summary>
        /// Techincal Log Item
        /// </summary>
        Techy,
        /// <summary>
        /// Item audit item with Append Message data
        /// </summary>
        ItemInformation,
        /// <summary>
        /// Items History Auditlog
        /// </summary>
        ItemAudit
    }

    internal enum LogMessageMatchType
    {
        Full,
        StartsWith,
        Contains
    }

    internal enum LogMonitorMessageType
    {
        Ignore,
        Expect
    }

    /// <summary>
    /// Gaps are reserved deliberately. Members from License, which is 144, count up to 160, and
    /// UpdateItem is 300. Inserting a member in the middle shifts every implicit value after it.
    /// </summary>
    public enum AuditType
    {
        General,
        Server,
        FileLoad,
        Purge,
        Email,
        Export,
        CaptureImages,
        Calc,
        Customer,
        Batch,
        Transaction,
        Audit11,
        Audit12,
        Audit13,
        Audit14,
        Audit15,
        /// <summary>
        /// External is 80 and GeneralItem is 100. The values between are unused.
        /// </summary>
        External = 80,
        GeneralItem = 100,
        VerifyItem,
        ViewItem = 130,
        Delete = 140,
        License = 144,
        Audit145,
        Audit146,
        Audit147,
        Audit148,
        Audit149,
        /// <summary>
        /// The implicit numbering continues from Audit149, so User is 150.
        /// </summary>
        User,
        Reservation,
        FileBuild,
        Scanner,
        PostingFile,
        MicrCorrection,
        Audit156,
        Audit157,
        Audit158,
        Audit159,
        Audit160,
        UpdateItem = 300
    }

    #endregion Enums

    public interface IElroRiaLogger : MelsaRia.Interfaces.ILogger, AmpVerifer.Interfaces.IVerifyLogger
    {
        long? BatchId { get; set; }

        void LogInformationMessage(Item _Item, AuditType _AuditType, string _Message);

        void LogErrorMessage(Exception ex, long? _ItemId, AuditType _AuditType, string _Message);

        void LogErrorMessage(long? _ItemId, AuditType _AuditType, string _Message);

        void LogErrorMessage(Exception ex, AuditType audit, string _MoreMessage);
    }
}
