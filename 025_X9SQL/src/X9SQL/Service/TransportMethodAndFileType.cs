/*
 * Declares file transport methods and inbound or outbound X9 file kinds.
 */
namespace X9SQL.Service
{
    public enum TransportMethod
    {
        FileCopy = 0,
        FTP = 1,
        Unknown = 2
    }

    enum EFileType
    {
        InboundX9=0,
        OutboundX9=1
    }
}
