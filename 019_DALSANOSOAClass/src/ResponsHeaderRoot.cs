/*
 * Envelope holding only a MINEVELResponseHeader, with no payload.
 */
namespace DALSANO_SOA_Class
{
  public class ResponsHeaderRoot
  {
    public MINEVELResponseHeader MINEVELResponseHeader { get; set; }
  }
}
