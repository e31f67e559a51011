// Stands in for the native Ax9Lib64.dll: the X9.37 (DSTU 2003) field widths of each record type.
using System.Collections.Generic;

namespace Ax9Lib
{
    static class Fields
    {
        public static readonly Dictionary<string, int[]> Widths = new Dictionary<string, int[]>
        {
            ["01"] = new[] { 2, 2, 1, 9, 9, 8, 4, 1, 18, 18, 1, 2, 4, 1 },
            ["10"] = new[] { 2, 2, 9, 9, 8, 8, 4, 1, 1, 8, 14, 10, 1, 2, 1 },
            ["20"] = new[] { 2, 2, 9, 9, 8, 8, 10, 4, 2, 9, 5, 12 },
            ["25"] = new[] { 2, 15, 1, 8, 1, 20, 10, 15, 1, 1, 1, 1, 2, 1, 1 },
            ["26"] = new[] { 2, 1, 9, 8, 15, 18, 5, 15, 1, 1, 1, 1, 3 },
            ["28"] = new[] { 2, 2, 9, 8, 15, 1, 1, 1, 1, 19, 1, 20 },
            ["31"] = new[] { 2, 8, 1, 20, 10, 1, 2, 1, 8, 15, 1, 1, 1, 9 },
            ["32"] = new[] { 2, 1, 9, 8, 15, 18, 5, 15, 1, 1, 1, 1, 3 },
            ["33"] = new[] { 2, 18, 15, 15, 8, 22 },
            ["35"] = new[] { 2, 2, 9, 8, 15, 1, 1, 1, 1, 19, 1, 20 },
            ["50"] = new[] { 2, 1, 9, 8, 2, 2, 7, 1, 2, 1, 2, 5, 7, 7, 1, 8, 15 },
            ["61"] = new[] { 2, 15, 1, 9, 20, 10, 15, 1, 1, 1, 1, 1, 3 },
            ["70"] = new[] { 2, 4, 12, 12, 5, 20, 25 },
            ["85"] = new[] { 2, 9, 14, 6, 24, 25 },
            ["90"] = new[] { 2, 6, 8, 14, 9, 18, 8, 15 },
            ["99"] = new[] { 2, 6, 8, 8, 16, 14, 10, 16 },
        };

        /// <summary>Records that belong to an item (a 25 check, 31 return or 61 credit and what follows it).</summary>
        public static bool ItemLevel(string type) =>
            type is "25" or "26" or "27" or "28" or "31" or "32" or "33" or "34" or "35" or "50" or "52" or "54" or "61" or "62" or "68";

        /// <summary>The amount field of an item record.</summary>
        public static int AmountField(string type) => type == "25" ? 7 : type == "31" ? 5 : type == "61" ? 6 : 0;
    }
}
