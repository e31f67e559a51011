/*
 * Joins an array of strings into one comma-separated line, placing each value exactly as given
 * with no quoting.
 */
namespace MelsaRia.X9Lib.AmpCommon
{
    static class StringArrayExtensions
    {
        #region Public Methods

        /// <summary>
        /// Extension method used to transform an array of string values to a comma-delimited string.
        /// </summary>
        public static string ToCsvLine(this string[] values)
        {
            // A null array and an empty one both give an empty string.
            if (values == null || values.Length == 0)
            {
                return string.Empty;
            }

            string sLine = string.Empty;

            for (int i = 0; i < values.Length; i++)
            {
                if (i == 0)
                {
                    sLine = values[i];
                }
                else
                {
                    if (i <= (values.Length - 1))
                    {
                        // Each later value follows a comma, so {"a","b","c"} builds "a", then
                        // "a,b", then "a,b,c".
                        sLine = string.Format("{0},{1}", sLine, values[i]);
                    }
                }
            }

            return sLine;

        }

        #endregion
    }
}
