/*
 * Header carrying a Status under two property names that differ only in letter case.
 */
namespace DALSANO_SOA_Class
{
  public class MINEVELResponseHeader
  {
    public Status status { get; set; }

    public Status Status { get; set; }
  }
}
