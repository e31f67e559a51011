/*
 * Pairs a return reason's display text with its code, both set together by the constructor.
 */
namespace GaltaVia
{
    public class ReturnReasonItem
    {
        public string ReturnText { get; set; }
        public string ReturnCode { get; set; }

        public ReturnReasonItem(string T, string C)
        {
            this.ReturnText = T;
            this.ReturnCode = C;
        }


    }
}
