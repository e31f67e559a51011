/*
 * Holds a person's full name for a Member's personData.
 */
namespace DALSANO_SOA_Class
{
  public class PersonData
  {
    public string fullName { get; set; }
  }
}
