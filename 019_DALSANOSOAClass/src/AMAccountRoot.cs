/*
 * Wraps a MINEVELResponseHeader and one CCAccount, held under the AMAccount property.
 */
namespace DALSANO_SOA_Class
{
  public class AMAccountRoot
  {
    public MINEVELResponseHeader MINEVELResponseHeader { get; set; }

    public CCAccount AMAccount { get; set; }
  }
}
