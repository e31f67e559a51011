namespace MelsaRia.Tools.Extensions
{
    /// <summary>
    /// ExtensionAttributer to make it compile
    /// </summary>
#if !NET45
    internal class ExtensionAttribute : System.Attribute
    {
    }  // ExtensionAttribute
#endif
}
