// Stands in for ibex4, the commercial XSL-FO to PDF engine (FODocument.generate and its runtime
// licence key) that X9Qualifier's XMLtoPDF calls; the engine can't be had here. There is no
// XSL-FO renderer behind it: generate reports that none is installed.
using System;
using System.IO;

namespace ibex4
{
    public class FODocument
    {
        /// <summary>Renders the XML data through the XSL-FO template into the PDF stream; no renderer is installed.</summary>
        public void generate(Stream xml, Stream xsl, Stream pdf)
        {
            throw new NotSupportedException("No XSL-FO engine is installed.");
        }
    }
}

namespace ibex4.licensing
{
    public static class Generator
    {
        static string s_runtimeKey = "";

        public static string GetVersion()
        {
            return typeof(Generator).Assembly.GetName().Version.ToString();
        }

        public static void setRuntimeKey(string key)
        {
            s_runtimeKey = key ?? "";
        }
    }
}
