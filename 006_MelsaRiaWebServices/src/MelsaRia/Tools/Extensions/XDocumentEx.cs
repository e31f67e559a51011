/*
 * Extension that finds the first element of a given name anywhere in an XDocument, returning null
 * when the document has none.
 */
using System.Linq;
using System.Xml.Linq;

namespace MelsaRia.Tools.Extensions
{
  public static class XDocumentEx
  {
    public static XElement FirstDescendant(this XDocument x, string descendant)
    {
      XElement result = null;
      int count = 0;
      foreach (XElement code in
        from code
        in x.Descendants(descendant)
        select code)
      {
        result = code;
        // ++count is 1 on the first pass, so the loop always stops after taking one element.
        if (++count > 0) break;
      }
      return result;
    }
  }
}
