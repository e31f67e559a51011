using MelsaRia.IRDPrint;

namespace System
{
    /// <summary>
    /// An exception that carries the print result to hand back to the caller.
    /// </summary>
    public class x9Exception : Exception
    {
        public x9Exception(x9Result result) : base(result.Message)
        {
            Result = result;
        }

        public x9Result Result { get; private set; }
    }
}
