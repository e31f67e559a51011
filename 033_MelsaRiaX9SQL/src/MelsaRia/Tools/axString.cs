/*
 * Formats an integer flag as 1/0, True/False or Yes/No, and builds placeholder strings sized from
 * a StringBuilder's capacity.
 */
using System.Linq;
using System.Text;

namespace MelsaRia.Tools
{
    public static class axString
    {
        public enum EBoolFormat
        {
            ZeroOrOne,
            TrueFalse,
            YesNo
        }
        public static string GetBoolText(int n, EBoolFormat eFormat)
        {
            // Only exactly 1 counts as true, so 2 or -1 give "0", "False" or "No".
            bool b = n == 1;
            string t;
            // choices
            switch(eFormat)
            {
                case EBoolFormat.TrueFalse:
                    t = b ? "True" : "False";
                    break;
                case EBoolFormat.YesNo:
                    t = b ? "Yes" : "No";
                    break;
                default:
                    t = b ? "1" : "0";
                    break;
            }

            // return 
            return t;
        }

        public static void InitStr(int len, ref string s, out StringBuilder sb)
        {
            sb = new StringBuilder(len);
            sb.Append('\0');
            // The count comes from the capacity, not the length, so len 16 gives one NUL and 8
            // asterisks. A capacity below 8 makes the count negative and Append throws.
            sb.Append('*', sb.Capacity - 8);
            s = sb.ToString();
        }
        public static void InitStr(string input, int len, ref string s, out StringBuilder sb)
        {
            // The content starts with input and the capacity is at least its length, so input "ab"
            // with len 16 gives "ab", a NUL, then 8 asterisks.
            sb = new StringBuilder(input, len);
            sb.Append('\0');
            sb.Append('*', sb.Capacity - 8);
            s = sb.ToString();
        }
    }
}
