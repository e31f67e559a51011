/*
 * Status code and description, both text, as carried by MINEVELResponseHeader.
 */
namespace DALSANO_SOA_Class
{
  public class Status
  {
    public string statusDesc { get; set; }
    public string statusCode { get; set; }
  }
}
