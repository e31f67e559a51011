/*
 * Wraps a print job's integer return code with a message. The code can come from a raw int or a
 * Code value. Its text is looked up in a fixed table unless a message is passed in, and Success
 * holds only for code 0.
 */
namespace MelsaRia.IRDPrint
{
    /// <summary>
    /// Result of a print job: the renderer's return code (0 is success) and its message.
    /// </summary>
    public class x9Result
    {
        /// <summary>
        /// The values are not contiguous, and an int outside this set can still be stored in
        /// ErrorCode.
        /// </summary>
        public enum Code
        {
            OK = 0,
            FILE_NOT_FOUND = 2,
            INVALID_FILE = 3,
            NO_ITEMS = 4,
            ERRORPRINTING = 10,
            WORKING_DIR_NOT_SET = 20,
            WORKING_DIR_DOES_NOT_EXIST = 21,
            CREATE_FOLDER_FAILED = 60
        }

        /// <summary>
        /// The message comes from the table; for example, 20 gives "The working directory is not
        /// set."
        /// </summary>
        public x9Result(int errorCode)
        {
            ErrorCode = errorCode;
            Message = MessageText(errorCode);
        }

        public x9Result(Code code) : this((int)code)
        {
        }

        /// <summary>
        /// Uses the caller's message as it is and skips the table lookup.
        /// </summary>
        public x9Result(Code code, string message)
        {
            ErrorCode = (int)code;
            Message = message;
        }

        public int ErrorCode { get; private set; }

        public string Message { get; private set; }

        public bool Success
        {
            get { return ErrorCode == 0; }
        }

        /// <summary>
        /// Casting any int to Code succeeds even when no member matches, and such codes fall to the
        /// default; 7, for example, yields "Error 7".
        /// </summary>
        private static string MessageText(int errorCode)
        {
            switch ((Code)errorCode)
            {
                case Code.OK: return "Success";
                case Code.FILE_NOT_FOUND: return "The X9.37 file does not exist.";
                case Code.INVALID_FILE: return "The file is not an X9.37 file.";
                case Code.NO_ITEMS: return "No items to print in the file.";
                case Code.ERRORPRINTING: return "Error printing.";
                case Code.WORKING_DIR_NOT_SET: return "The working directory is not set.";
                case Code.WORKING_DIR_DOES_NOT_EXIST: return "The working directory does not exist.";
                case Code.CREATE_FOLDER_FAILED: return "Unable to create the output folder.";
                default: return "Error " + errorCode.ToString();
            }
        }
    }
}
