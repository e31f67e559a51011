using MelsaRia.WebServices.Verify;

namespace MelsaRia.WebServices.Verify
{
  // This class must match the VerifyResultParms class located in the PHP webservices on the MIS
  public class VerifyResultParms
  {
    public VerifyLicense License { get; set; }
    public VerifyContext Context { get; set; }
    public VerifyResultParms()
    {
      License = new VerifyLicense();
      Context = new VerifyContext();
    }
  }
}
