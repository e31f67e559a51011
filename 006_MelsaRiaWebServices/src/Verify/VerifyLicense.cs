namespace MelsaRia.WebServices.Verify
{
  //helper object to pass CustomerId and license features
  public class VerifyLicense
  {
    /// <summary>
    /// Name for your website
    /// </summary>
    public string CustomerID { get; set; }

    /// <summary>
    /// must match LicLib.AMPWEBLicenseFeatures enum list
    /// </summary>
    public uint AMPWEBLicenseFeatures { get; set; }

    public VerifyLicense()
    {

    }
  }
}
