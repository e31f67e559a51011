/*
 * Holds an organization's name for a Member's organizationData.
 */
namespace DALSANO_SOA_Class
{
  public class OrganizationData
  {
    public string orgName { get; set; }
  }
}
