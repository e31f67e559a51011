/*
 * Party record with a floatName, person or organization details, and a list of postal Address
 * entries.
 */
using System.Collections.Generic;

namespace DALSANO_SOA_Class
{
  public class Member
  {
    public string floatName { get; set; }

    public PersonData personData { get; set; }

    public OrganizationData organizationData { get; set; }

    public List<Address> postalAddress { get; set; }
  }
}
