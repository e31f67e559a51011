/*
 * An IRD job whose constructor turns IsRNL on; otherwise plain x9IRD.
 */
namespace MelsaRia.IRDPrint.Formatters
{
    public class x9RNL : x9IRD
    {

        public x9RNL(string file) : base(file)
        {
            IsRNL = true;
        }


    }
}
