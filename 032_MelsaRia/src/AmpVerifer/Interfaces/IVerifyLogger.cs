using System;

namespace AmpVerifer.Interfaces
{
    /// <summary>
    /// Logger handed to the Verify library.
    /// </summary>
    public interface IVerifyLogger
    {
        void LogInformationMessage(LogMessage msg);

        void LogWarningMessage(LogMessage msg);

        void LogErrorMessage(LogMessage msg);

        void LogErrorMessage(Exception ex, LogMessage msg);
    }
}
