/*
 * Response envelope with a MINEVELResponseHeader and a list of Transaction entries.
 */
using System.Collections.Generic;

namespace DALSANO_SOA_Class
{
  public class AccountTransactionRoot
  {
    public MINEVELResponseHeader MINEVELResponseHeader { get; set; }

    public List<Transaction> transactions { get; set; }
  }
}
