/*
 * One transaction with its amount, account type and subtype, all kept as strings.
 */
namespace DALSANO_SOA_Class
{
  public class Transaction
  {
    public string transactionAmount { get; set; }

    public string transactionAccountType { get; set; }

    public string transactionSubType { get; set; }
  }
}
