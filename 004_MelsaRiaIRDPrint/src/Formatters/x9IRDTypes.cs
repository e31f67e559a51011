using System.Drawing;
using System.Drawing.Printing;

namespace MelsaRia.IRDPrint.Formatters
{ 
    /// <summary>
    /// Values are passed to the native library through x9Parameters, so their order and numbers
    /// must stay fixed.
    /// </summary>
    internal enum PrinterType
    {
        Generic=0,
        OCE,
        Troy,
        Xerox,
        Image
    }     

    internal enum FileType
    {
        PCL=0,
        PDF
    }

    /// <summary>
    /// Numbering is positional from zero; inserting a member shifts every later value.
    /// </summary>
    public enum PaperType
    {
        Qualified_3up_13inch = 0,
        Qualified_1up_11inch,
        Qualified_2up_8dot5inch,
        //these are for non-qualified returns
        NonQualified_3up_11inch,
        NonQualified_1up_3dot67inch,
        NonQualified_1up_11inch_AtBottom,
        NonQualified_1up_11inch_AtTop,
        Qualified_TIF,
        NonQualified_TIF,
        // Blank legal-size stock; the snippets print on it. Its sizes are the defaults the setter starts from.
        BlankLegalRight
    }    
}
