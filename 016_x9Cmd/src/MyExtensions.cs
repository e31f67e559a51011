/*
 * Builds the display text for an analysis log item: each argument is formatted through
 * Program.FormatForDisplay with the item's Canadian flag, and the results are substituted into the
 * item code's Message, used as a format string. With two or more arguments and a first argument
 * that is a string containing {0}, that string is itself a format for the remaining arguments.
 */
using System;

using x9View;
using x9View.Fields;

namespace x9Cmd
{
    static class MyExtensions
    {
        public static string FormatForDisplay(this AnalyzeLogItem item)
        {
            string[] formatted;

            // With no arguments the message is returned as it stands.
            if (item.Arguments == null) return item.Code.Message;
            else
            {
                if (item.Arguments.Length <= 1)
                {
                    formatted = new string[item.Arguments.Length];
                    for (int i = 0; i < item.Arguments.Length; i++)
                        formatted[i] = Program.FormatForDisplay(item.Arguments[i], item.IsCanadian);
                }
                else
                {
                    var firstArg = item.Arguments[0] as string;
                    // Example: Arguments {"{0} of {1}", 5, 7} give "5 of 7", which becomes the
                    // single argument to Code.Message.
                    if (firstArg == null || !firstArg.Contains("{0}"))
                    {
                        formatted = new string[item.Arguments.Length];
                        for (int i = 0; i < item.Arguments.Length; i++)
                            formatted[i] = Program.FormatForDisplay(item.Arguments[i], item.IsCanadian);
                    }
                    else
                    {
                        var probablyFrbArray = new string[item.Arguments.Length - 1];
                        for (var i = 0; i < (item.Arguments.Length - 1); i++)
                            probablyFrbArray[i] = Program.FormatForDisplay(item.Arguments[i + 1], item.IsCanadian);

                        formatted = new[] { string.Format(firstArg, probablyFrbArray) };
                    }
                }
            }
            
            return string.Format(item.Code.Message, formatted);
        }
    }
}
