/*
 * Flat account record shared by several response envelopes; every field, balances and dates
 * included, is a string.
 */
namespace DALSANO_SOA_Class
{
  public class CCAccount
  {
    public string accountNumber { get; set; }
    public string accountType { get; set; }
    public string accessNumber { get; set; }
    public string lastPaymentDate { get; set; }
    public string nextPaymentDate { get; set; }
    /// <summary>
    /// Both balances are text, so parse them before comparing or adding them.
    /// </summary>
    public string availableBalance { get; set; }
    public string fiident { get; set; }
    public string accountStatus { get; set; }
    public string ledgerBalance { get; set; }
    public string productId { get; set; }
    public string accountStatusCode { get; set; }
    public string accountBalanceCode { get; set; }
  }
}
