/*
 * Response envelope pairing a MINEVELResponseHeader with a single Member.
 */
namespace DALSANO_SOA_Class
{
  public class MemberRoot
  {
    public MINEVELResponseHeader MINEVELResponseHeader { get; set; }

    public Member member { get; set; }
  }
}
