/*
 * One hold on an account; the amount and start date are strings and need parsing before use.
 */
namespace DALSANO_SOA_Class
{
  public class AccountHoldRecord
  {
    public string holdAmount { get; set; }
    public string startDate { get; set; }
    public string holdDescription { get; set; }
    public string checkNumber { get; set; }
    public string accountHoldId { get; set; }
  }
}
