/*
 * Marks an IRD job as images-only; otherwise identical to x9IRD.
 */
namespace MelsaRia.IRDPrint.Formatters
{
    public class x9Images : x9IRD
    {
        public x9Images(string file) : base(file)
        {
        }
    }
}
