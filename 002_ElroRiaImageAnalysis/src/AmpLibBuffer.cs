namespace ElroRia.ImageAnalysis
{
    /// <summary>
    /// AmpLib work buffers the analyzer keeps the two sides of a check in.
    /// </summary>
    public enum AmpLibBuffer
    {
        Front = 0,
        Rear = 1
    }
}
