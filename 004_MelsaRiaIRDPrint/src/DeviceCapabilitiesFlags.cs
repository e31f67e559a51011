namespace MelsaRia.IRDPrint
{
    /// <summary>
    /// The winspool DeviceCapabilities queries (Windows DC_* values).
    /// </summary>
    internal enum DeviceCapabilitiesFlags : short
    {
        DC_PAPERS = 2,
        DC_PAPERSIZE = 3,
        DC_BINS = 6,
        DC_DUPLEX = 7,
        DC_BINNAMES = 12,
        DC_PAPERNAMES = 16
    }
}
