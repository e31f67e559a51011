using System.Runtime.InteropServices;

namespace MelsaRia.X9Lib
{
    /// <summary>The five MICR line fields.</summary>
    public class MicrFields
    {
        public string AuxOnUs = "";
        public string Epc = "";
        public string Routing = "";
        public string OnUs = "";
        public string Amount = "";
    }

    /// <summary>A confidence (0-100) per MICR field; passed to the native MICR match.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct MicrFieldsConfidence
    {
        public int AuxOnUs;
        public int Epc;
        public int Routing;
        public int OnUs;
        public int Amount;
    }

    /// <summary>What X9Lib.MicrMatch found.</summary>
    public class MicrMatchResult
    {
        public X9Result X9Result = X9Result.Success;
        public MicrFieldsConfidence MicrFieldsConfidence;
        public int MinConfidence;
        public int TotalConfidence;
        public int NumAsterisks;
        public int NumCorrected;
        public MicrFields CorrectedMicrFields = new MicrFields();
    }
}
