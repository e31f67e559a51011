/*
 * Account identified by number, type and subtype, with its AccessMember entries in Members.
 */
using System.Collections.Generic;

namespace DALSANO_SOA_Class
{
  public class Account
  {
    public string accountNumber { get; set; }

    public string accountType { get; set; }

    public string accountSubType { get; set; }

    public List<AccessMember> Members { get; set; }
  }
}
