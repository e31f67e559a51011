namespace MelsaRia.Interfaces
{
    /// <summary>
    /// Level of a log row.
    /// </summary>
    public enum ELogType
    {
        Information,
        Warning,
        Error,
        Techy
    }
}
