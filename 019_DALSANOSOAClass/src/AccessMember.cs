/*
 * Pairs an access number with an account ownership code, both kept as text.
 */
namespace DALSANO_SOA_Class
{
  public class AccessMember
  {
    public string accessNumber { get; set; }

    public string accountOwnershipCode { get; set; }
  }
}
