/*
 * Output holder returning one string value from a test call.
 */
namespace MelsaRia.WebServices
{
  public class TestResult
  {
    public string Stringvalue { get; set; }

  }
}
