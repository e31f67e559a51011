/*
 * Response envelope carrying a MINEVELResponseHeader and a list of AccountHoldRecord entries.
 */
using System.Collections.Generic;

namespace DALSANO_SOA_Class
{
  public class AccountHoldRoot
  {
    public MINEVELResponseHeader MINEVELResponseHeader { get; set; }

    public List<AccountHoldRecord> accountHoldRecords { get; set; }
  }
}
