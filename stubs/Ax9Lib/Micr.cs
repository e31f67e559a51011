// Stands in for the native Ax9Lib64.dll: MICR line text (E13B) into its fields, and the account
// of an on-us field. Canonical
// symbols: A transit, B amount, C on-us, D dash. The translator starts with the characters the
// source uses for "0123456789ABCD" in that order; spaces and rejects (*) stay as they are.
using System;
using System.Linq;
using System.Text;
using MelsaRia.X9Lib;

namespace Ax9Lib
{
    static class Micr
    {
        const string Canonical = "0123456789ABCD";

        /// <summary>Fields in the order aux on-us, EPC, routing, on-us, amount; on-us symbols as '/', dashes as '-'.</summary>
        public static X9Result Parse(string source, string translator, out string[] fields)
        {
            fields = new[] { "", "", "", "", "" };
            if (string.IsNullOrEmpty(translator)) translator = Canonical;
            var sb = new StringBuilder();
            foreach (var c in source)
            {
                int i = translator.IndexOf(c);
                sb.Append(i >= 0 && i < Canonical.Length ? Canonical[i] : c);
            }
            var s = sb.ToString();
            int a1 = s.IndexOf('A'), a2 = a1 < 0 ? -1 : s.IndexOf('A', a1 + 1);
            if (a1 < 0 || a2 < 0) return X9Result.InvalidMicr;
            fields[2] = s.Substring(a1 + 1, a2 - a1 - 1).Replace('D', '-').Trim();
            var left = s.Substring(0, a1).TrimEnd();
            if (left.Length > 0 && char.IsDigit(left[^1]) && (left.Length == 1 || left[^2] is 'C' or ' '))
            {
                fields[1] = left[^1].ToString();
                left = left.Substring(0, left.Length - 1);
            }
            fields[0] = Symbols(left);
            var right = s.Substring(a2 + 1);
            int b = right.IndexOf('B');
            if (b >= 0)
            {
                fields[4] = right.Substring(b + 1).Replace("B", "").Trim();
                right = right.Substring(0, b);
            }
            fields[3] = Symbols(right);
            return X9Result.Success;
        }

        static string Symbols(string s) => s.Replace('C', '/').Replace('D', '-').Trim().Trim('/').Trim();

        /// <summary>
        /// The account of an on-us field by a layout, the first comma-separated part of the caller's
        /// layout string (e.g. "1-2-3/,13,2,0,0,0,0,1"): the account is up to as many groups, joined
        /// by dashes, as the layout names ("1-2-3": three), and a '/' in the layout ends it at the
        /// field's first on-us symbol ('/'). What follows the account is the not-account part (the
        /// check number of a personal check, or the transcode). Blanks and on-us symbols round either
        /// part are dropped. The stand-in reads no other part of the layout string.
        /// </summary>
        public static void AccountParse(string layout, string onus, out string account, out string notAccount)
        {
            var pattern = (layout ?? "").Split(',')[0].Trim();
            var s = (onus ?? "").Trim().Trim('/').Trim();
            int end = pattern.EndsWith("/") ? s.IndexOf('/') : -1;
            account = end < 0 ? s : s.Substring(0, end);
            notAccount = end < 0 ? "" : s.Substring(end + 1);
            var groups = account.Split('-');
            int allowed = Math.Max(1, pattern.TrimEnd('/').Split('-').Length);
            if (groups.Length > allowed)
            {
                account = string.Join("-", groups.Take(allowed));
                notAccount = string.Join("-", groups.Skip(allowed)) + (notAccount.Length > 0 ? "/" + notAccount : "");
            }
            account = account.Trim(' ', '/', '-');
            notAccount = notAccount.Trim(' ', '/', '-');
        }

        /// <summary>
        /// On-us "account/check" or "account/transcode": with an aux on-us (the check number of a
        /// business check) the part after the account is the transcode, else the check number.
        /// </summary>
        public static void AccountCheckTrans(string onus, string aux, out string account, out string check, out string transcode)
        {
            var parts = (onus ?? "").Split('/', StringSplitOptions.RemoveEmptyEntries).Select(p => p.Trim()).Where(p => p.Length > 0).ToArray();
            account = parts.ElementAtOrDefault(0) ?? "";
            aux = (aux ?? "").Trim('/', ' ');
            if (aux.Length > 0)
            {
                check = aux;
                transcode = parts.ElementAtOrDefault(1) ?? "";
            }
            else
            {
                check = parts.ElementAtOrDefault(1) ?? "";
                transcode = parts.ElementAtOrDefault(2) ?? "";
            }
        }
    }
}
