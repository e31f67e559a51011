/*
 * Response envelope with a MINEVELResponseHeader and a list of Account entries.
 */
using System.Collections.Generic;

namespace DALSANO_SOA_Class
{
  public class PartyAccountRoot
  {
    public MINEVELResponseHeader MINEVELResponseHeader { get; set; }

    public List<Account> Accounts { get; set; }
  }
}
