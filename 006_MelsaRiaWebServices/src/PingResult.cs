/*
 * Result object whose single flag reports a ping, false until set.
 */
namespace MelsaRia.WebServices
{
  public class PingResult 
  {
    public bool Pinged = false;
  }
}
