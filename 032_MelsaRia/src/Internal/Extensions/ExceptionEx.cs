/*
 * Builds one readable message from the first four levels of an exception's inner chain, and sorts
 * exceptions by substring tests on the top-level Message only. Inner exceptions are never
 * consulted by the database, duplicate-key or foreign-key predicates. DatabaseIsDown matches
 * case-sensitively, while most tests in DatabaseIsBusy lowercase the message first.
 */
using System;
using System.Text;


namespace MelsaRia.Internal.Extensions
{
    public static class ExceptionEx
    {
        private static void AppendPeriod(ref StringBuilder sb)
        {
            // Adds a period only to a non-empty builder not already ending in one, so joined
            // messages read as sentences.
            if (sb.Length > 0 && sb[sb.Length - 1] != '.')
                sb.Append(".");
        }

        public static string DeepMessage(this Exception ex)
        {
            // Each level is added only when all levels above exist; anything below the fourth
            // level is dropped. With "A" and inner "B." the result is "A. B.".
            var sb = new StringBuilder(ex.Message);

            if (ex.InnerException != null)
            {
                AppendPeriod(ref sb);
                sb.AppendFormat(" {0}", ex.InnerException.Message);
            }

            if (ex.InnerException != null && ex.InnerException.InnerException != null)
            {
                AppendPeriod(ref sb);
                sb.AppendFormat(" {0}", ex.InnerException.InnerException.Message);
            }

            if (ex.InnerException != null && ex.InnerException.InnerException != null && ex.InnerException.InnerException.InnerException != null)
            {
                AppendPeriod(ref sb);
                sb.AppendFormat(" {0}", ex.InnerException.InnerException.InnerException.Message);
            }

            return sb.ToString();
        }

        public static bool DatabaseIsDown(this Exception ex)
        {
            // Case-sensitive matches, so a message with different capitalisation is not
            // recognised.
            if (ex.Message.Contains("The server was not found or was not accessible")) return true;
            if (ex.Message.Contains("Cannot open database")) return true;  // when db is being restored

            if (ex.Message.Contains("pipe has been ended"))  // when db is stopped, etc.
                return true;

            return false;
        }

        public static bool DatabaseIsBusy(this Exception ex)
        {
            // Lowercasing first lets "Deadlock" or "TIMEOUT" match; the "not accessible for
            // queries" test below stays case-sensitive.
            if (ex.Message.ToLower().Contains("deadlock")) return true;

            if (ex.Message.ToLower().Contains("timeout")) return true;

            if (ex.Message.Contains("not accessible for queries")) return true;

            if (ex.Message.ToLower().Contains("transport")) return true;   // Data access layer during long runninng app on client side

            if (ex.Message.ToLower().Contains("testbusy")) return true;

            if (ex.Message.ToLower().Contains("cannot be committed")) return true;

            if (ex.Message.ToLower().Contains("severe error occurred on the current command"))
                return true;

            return false;
        }



        public static bool IsDuplicateKey(this Exception ex)
        {
            // Lowercased, so "Duplicate Key" also matches.
            return ex.Message.ToLower().Contains("duplicate key"); // applies to both mssql and ora;
        }

        public static bool IsForeignKey(this Exception ex)
        {
            return ex.Message.ToLower().Contains("foreign key");
        }
    }
}
