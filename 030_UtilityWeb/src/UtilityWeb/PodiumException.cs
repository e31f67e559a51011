/*
 * Defines an exception type that mirrors the standard Exception constructors and adds one that
 * wraps another exception under a fixed message.
 */
using System;

namespace UtilityWeb
{
    public class PodiumException : Exception
    {
        public PodiumException()
            : base()
        { }

        public PodiumException(string message) : base(message) { }

        /// <summary>
        /// The message is always the fixed text, and e becomes InnerException, so e's own message
        /// is reachable only through it.
        /// </summary>
        public PodiumException(Exception e)
            : base("We%27re sorry.  There was a problem with your request: ", e)
        { }

        public PodiumException(string message, Exception innerException)
            : base(message, innerException) { }
    }
}
