namespace MelsaRia.IRDPrint
{
    /// <summary>
    /// Printer paper bins, numbered as the Windows DMBIN_* values the spooler reports.
    /// </summary>
    public enum PaperSource : short
    {
        Upper = 1,
        Lower = 2,
        Middle = 3,
        Manual = 4,
        Envelope = 5,
        EnvelopeManual = 6,
        Auto = 7,
        Tractor = 8,
        SmallFormat = 9,
        LargeFormat = 10,
        LargeCapacity = 11,
        Cassette = 14,
        FormSource = 15
    }

    /// <summary>
    /// A printer tray: its name and bin number.
    /// </summary>
    public class x9Tray
    {
        public static x9Tray Default
        {
            get { return new x9Tray("Automatically Select", PaperSource.Auto); }
        }

        public x9Tray(string description, PaperSource id)
        {
            Description = description;
            ID = id;
        }

        public string Description { get; private set; }

        public PaperSource ID { get; private set; }
    }
}
