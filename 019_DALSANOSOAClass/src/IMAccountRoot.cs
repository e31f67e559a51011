/*
 * Wraps a MINEVELResponseHeader and one CCAccount under the imAccount property.
 */
namespace DALSANO_SOA_Class
{
  public class IMAccountRoot
  {
    public MINEVELResponseHeader MINEVELResponseHeader { get; set; }

    public CCAccount imAccount { get; set; }
  }
}
