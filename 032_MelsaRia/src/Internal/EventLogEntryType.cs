/*
 * Mirrors the event log entry kinds of System.Diagnostics.EventLogEntryType under this namespace,
 * with equal numeric values, so casting between the two enums keeps the same kind.
 */
#region Usings
using System.Diagnostics;
#endregion

namespace MelsaRia.Internal
   {
   /// <summary>
   /// Translate different naming conventions
   /// </summary>
   public enum EventLogEntryType
      {
      /// <summary>
      /// Values come from the framework enum rather than literals, so the two cannot drift apart.
      /// </summary>
      Error = (int)System.Diagnostics.EventLogEntryType.Error,
      Warning = (int)System.Diagnostics.EventLogEntryType.Warning,
      Information = (int)System.Diagnostics.EventLogEntryType.Information,
      SuccessAudit = (int)System.Diagnostics.EventLogEntryType.SuccessAudit,
      FailureAudit = (int)System.Diagnostics.EventLogEntryType.FailureAudit,
      }
   }
