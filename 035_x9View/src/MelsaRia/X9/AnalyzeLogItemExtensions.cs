using System;
using x9View;

namespace MelsaRia.X9
{
    /// <summary>
    /// The message text of an analysis log item: the code's message filled with its arguments.
    /// </summary>
    public static class AnalyzeLogItemExtensions
    {
        public static string FormatForDisplay(this AnalyzeLogItem item)
        {
            if (item.Arguments == null) return item.Code.Message;
            string[] formatted;
            var firstArg = item.Arguments.Length > 1 ? item.Arguments[0] as string : null;
            // A first argument holding "{0}" is a nested format that the other arguments fill.
            if (firstArg != null && firstArg.Contains("{0}"))
            {
                var inner = new string[item.Arguments.Length - 1];
                for (int i = 0; i < inner.Length; i++) inner[i] = X9View.FormatForDisplay(item.Arguments[i + 1], item.IsCanadian);
                formatted = new[] { string.Format(firstArg, inner) };
            }
            else
            {
                formatted = new string[item.Arguments.Length];
                for (int i = 0; i < formatted.Length; i++) formatted[i] = X9View.FormatForDisplay(item.Arguments[i], item.IsCanadian);
            }
            return string.Format(item.Code.Message, formatted);
        }
    }
}
