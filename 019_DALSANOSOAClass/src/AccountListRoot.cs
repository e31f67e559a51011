/*
 * Response envelope with a MINEVELResponseHeader and a list of CCAccount entries.
 */
using System.Collections.Generic;

namespace DALSANO_SOA_Class
{
  public class AccountListRoot
  {
    public MINEVELResponseHeader MINEVELResponseHeader { get; set; }

    public List<CCAccount> accounts { get; set; }
  }
}
