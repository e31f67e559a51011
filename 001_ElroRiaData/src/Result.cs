/*
 * Carries the outcome of an operation: an error flag, messages, a result code, an exception count
 * and a ProcessResult, all given success defaults by the constructor.
 */
using System.Xml.Serialization;

namespace ElroRia.Data
{
    public class Result
    {
        private Types.AmcResultCode _amcResultCode;

        public bool IsError { get; set; }
        public string InfoMessage { get; set; }
        public string ErrorMessage { get; set; }
        /// <summary>
        /// Reading Code while IsError is true turns a stored Success into Error in the field
        /// itself. The code then stays Error even if IsError is cleared later.
        /// </summary>
        public Types.AmcResultCode Code
        {
            get
            {
                if (IsError == true && _amcResultCode == Types.AmcResultCode.Success)
                {
                    _amcResultCode = Types.AmcResultCode.Error;
                }

                return _amcResultCode;
            }
            set
            {
                _amcResultCode = value;
            }
        }
        public int NumExceptions { get; set; }
        public ProcessResult ProcessResult { get; set; }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public Result()
        {
            IsError = false;
            Code = Types.AmcResultCode.Success;
            NumExceptions = 0;
            ProcessResult = new ProcessResult();
            ErrorMessage = string.Empty;
        }
    }
}
