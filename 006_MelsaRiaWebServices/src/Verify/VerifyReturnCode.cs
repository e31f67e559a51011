namespace MelsaRia.WebServices.Verify
{
  //result of a Verify call; Success is the only good outcome
  public enum VerifyReturnCode
  {
    Success = 0,
    Error,
    NoItem,
    NoItemBatch,
    NoContext,
    NotFinished,
    ServerIsDown
  }
}
