/*
 * Marks an IRD job as the CRD kind; otherwise identical to x9IRD.
 */
namespace MelsaRia.IRDPrint.Formatters
{
    public class x9CRD : x9IRD
    {
        public x9CRD(string file) : base(file)
        {
        }
    }
}
