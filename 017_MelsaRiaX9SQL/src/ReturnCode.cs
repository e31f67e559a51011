namespace MelsaRia.X9SQL
{
    /// <summary>
    /// Stores X9 return codes
    /// </summary>
    public class ReturnCode
    {
        /// <summary>
        /// ID key
        /// </summary>
        public int ID;

        /// <summary>
        /// Return code ID
        /// </summary>
        public char Code;

        /// <summary>
        /// Short description
        /// </summary>
        public string ShortDescription;

        /// <summary>
        /// Full description
        /// </summary>
        public string Description;

        /// <summary>
        /// Vendor specific code
        /// </summary>
        public string CatalystCode;

        /// <summary>
        /// Return code as a key
        /// </summary>
        public string Key
        {
            // Combines the one-character code with the vendor code through X9ReturnClient.GetKey.
            get { return X9ReturnClient.GetKey(Code, CatalystCode); }
        }

        /// <summary>
        /// Constructor with multiple arguments
        /// </summary>
        public ReturnCode(char code, string shortDescription, string description, string catCode)
        {
            Code = code;
            ShortDescription = shortDescription;
            Description = description;
            CatalystCode = catCode;
        }

        /// <summary>
        /// Default constructor
        /// </summary>
        public ReturnCode()
        {
            // A space marks a code that has not been set.
            Code = ' ';
        }
    }
}
