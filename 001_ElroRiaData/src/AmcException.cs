/*
 * An exception that carries an AmcResultCode alongside its message, so a catch block can branch on
 * Result instead of parsing the message text.
 */
using ElroRia.Data.Types;
using System;

namespace ElroRia.Data
{
    public class AmcException : Exception
    {
        public AmcResultCode Result;

        public AmcException(AmcResultCode r, string message) : base(message)
        {
            Result = r;
        }
    }
}
