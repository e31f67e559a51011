/*
 * Carries one log entry as four optional strings. The one-argument constructor fills only Message
 * and leaves the rest null.
 */
namespace AmpVerifer.Interfaces
{
    /// <summary>
    /// One message passed to an IVerifyLogger.
    /// </summary>
    public class LogMessage
    {
        public string Subject { get; set; }

        public string Message { get; set; }

        public string Benchmark { get; set; }

        public string TechyInfo { get; set; }

        public LogMessage()
        {
        }

        public LogMessage(string _Message)
        {
            Message = _Message;
        }
    }
}
