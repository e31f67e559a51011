/*
 * Input holder carrying one string value for a test call.
 */
namespace MelsaRia.WebServices
{
  public class TestParms 
  {
    public string Stringvalue { get; set; }
  }
}
