using MelsaRia.IRDPrint.x9Out;
using MelsaRia.IRDPrint.Formatters;

namespace MelsaRia.IRDPrint.OutputDevices
{
    public class x9TIF_File : x9File
    {
        #region Consts
        public const string DeviceName = @"TIF File";

        public const string ExtensionTIF = "tif";
        #endregion

        #region Properties
        public override string Description => DeviceName;

        public override string Extension => ExtensionTIF;

        public override string PrinterName { get; set; }

        public override bool IsPrintToFolder => true;
        #endregion

        #region Methods
      
        internal override x9Out.x9Out GetIF(string file)
        {
            // The first argument uses the same prefixed string that GetOutputKey returns for the
            // file.
            return (new x9TIF("TIF file://" + file, ""));
        }

        internal override string GetOutputKey(string file)
        {
            return @"TIF file://" + file;
        }

        internal override void ForcePrintSettings(x9IRD ird)
        {
            // Overwrites whatever nUp the IRD had, so TIF output always uses 1.
            ird.nUp = 1;
        }
        #endregion
    }
}
