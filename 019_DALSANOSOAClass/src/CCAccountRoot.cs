/*
 * Response envelope holding a MINEVELResponseHeader and two accounts of the same CCAccount shape.
 */
namespace DALSANO_SOA_Class
{
  public class CCAccountRoot
  {
    public MINEVELResponseHeader MINEVELResponseHeader { get; set; }

    public CCAccount CCAccount { get; set; }

    public CCAccount AXAccount { get; set; }
  }
}
