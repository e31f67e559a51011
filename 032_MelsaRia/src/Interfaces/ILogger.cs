using System;

namespace MelsaRia.Interfaces
{
    /// <summary>
    /// Logger used by the libraries; FileLogger writes it to a daily file, ElroRia's Logger to the database.
    /// </summary>
    public interface ILogger
    {
        string Subject { get; set; }

        string TechyInfo { get; set; }

        string Benchmark { get; set; }

        double BenchmarkMs { get; set; }

        void LogInformationMessage(string _Message);

        void LogWarningMessage(string _Message);

        void LogTechyMessage(string _Message);

        void LogErrorMessage(string _Message);

        void LogErrorMessage(string _Message, string _TechyInfo);

        void LogErrorMessage(Exception ex);

        void LogErrorMessage(Exception ex, string _MoreMessage);
    }
}
