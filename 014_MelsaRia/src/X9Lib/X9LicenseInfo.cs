using System;

namespace MelsaRia.X9Lib
{
    /// <summary>
    /// Licence facts read from the native licence data by X9Lib.GetLicenseInfo.
    /// </summary>
    public class X9LicenseInfo
    {
        public X9Features Features = new X9Features();
        public X9AmpLibFeatures AmpLibFeatures = new X9AmpLibFeatures();
        public string ExpirationDate = "";
        public string QualifierExpirationDate = "";
        public bool IsTemporary;

        public class X9Features
        {
            public bool E13B, Server, ImageRepair, MICRVerify, MICRBatch;
            public bool Class1, Class2, Class3, Class4, Class5;
            public bool FieldParse, Bar39, X9RCC, BarDM, PDF, ClickMode;
            public bool X937, X9180, X9TIFFQUALIFY, VMOK;
            public uint Bits;
            public bool[] Auth = new bool[32];
        }

        public class X9AmpLibFeatures
        {
            public bool AmpLib, Speed1, Speed2, Speed3, Speed4, Speed5;
            public uint Bits;
        }
    }
}
