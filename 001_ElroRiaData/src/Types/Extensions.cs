namespace ElroRia.Data.Types
{
    public static class Extensions
    {
        /// <summary>
        /// Returns true if itemType is not a check, false if it's a check.
        /// </summary>
        /// <param name="itemType"></param>
        /// <returns></returns>
        public static bool IsNonCheckType(this ItemType itemType)
        {
            // Any value other than Check, including undefined values, counts as a non-check.
            return itemType == ItemType.Check ? false : true;
        }
    }
}
