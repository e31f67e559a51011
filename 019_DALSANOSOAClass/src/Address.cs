namespace DALSANO_SOA_Class
{
  /// <summary>
  /// One postal address of a member; every part is a string and any may be null.
  /// </summary>
  public class Address
  {
    public string addressLine1 { get; set; }
    public string addressLine2 { get; set; }
    public string addressLine3 { get; set; }
    public string addressLine4 { get; set; }
    public string city { get; set; }
    public string stateProvince { get; set; }
    public string postalCode { get; set; }
    public string countryCode { get; set; }
  }
}
