/*
 * Bundles the results of a verify call with an overall code and messages.
 */
namespace MelsaRia.WebServices.Verify
{
  public class VerifyResults
  {
    public VerifyResult[] Results;
    /// <summary>
    /// Only the first result's code is checked; later entries do not affect ResultsFound.
    /// </summary>
    public bool ResultsFound { get { return Results != null && Results.Length > 0 && Results[0].ReturnCode != VerifyReturnCode.NotFinished && Results[0].ReturnCode != VerifyReturnCode.Error && Results[0].ReturnCode != VerifyReturnCode.ServerIsDown; } }
    //assume ok at start
    public VerifyReturnCode ReturnCode { get; set; }
    //my friendly error message
    public string Message { get; set; }
    //exceptions and technical issues
    public string TechyMessage { get; set; }
    /// <summary>
    /// A null array counts as zero items.
    /// </summary>
    public int ResultItemCount { get { return Results == null ? 0 : Results.Length; } }
  }
}
