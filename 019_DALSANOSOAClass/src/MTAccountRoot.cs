/*
 * Wraps a MINEVELResponseHeader and one CCAccount under the MTAccount property.
 */
namespace DALSANO_SOA_Class
{
  public class MTAccountRoot
  {
    public MINEVELResponseHeader MINEVELResponseHeader { get; set; }

    public CCAccount MTAccount { get; set; }
  }
}
