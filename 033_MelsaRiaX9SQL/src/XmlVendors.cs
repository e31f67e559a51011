using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace MelsaRia.X9SQL
{
  public class Vendor
  {
    public string ID;
    public string Account;
    public List<string> NotificationRecipients;
    public string Folder;
    public string Name;
  }

  /// <summary>
  /// Caches vendors by their ID, trimmed and upper-cased, so lookups ignore case and surrounding
  /// spaces.
  /// </summary>
  internal static class XmlVendors
  {
    private static Dictionary<string, Vendor> m_vendors;
    private static string m_vendorPath;

    static XmlVendors()
    {
      m_vendors = new Dictionary<string, Vendor>();
    }

    /// <summary>
    /// Load the vendor information from the file to the database.
    /// </summary>
    public static void SaveToDb(string value)
    {
      m_vendorPath = value;
      try
      {
        XDocument doc = XmlCommon.LoadFile(value, "vendors");
        // The dbUpdate flag is passed as true here, but the settings write inside LoadVendors does
        // not depend on it.
        LoadVendors(doc, true);
      }
      catch (Exception ex)
      {
        throw new Exception("Unable to load vendors from file. " + ex.Message);
      }
    }

    /// <summary>
    /// Get the list of Vendors.
    /// </summary>
    public static Dictionary<string, Vendor>.ValueCollection Vendors
    {
      get { return m_vendors.Values; }
    }

    /// <summary>
    /// Add the vendors to the database.
    /// </summary>
    /// <param name="doc">The Xml document with vendors.</param>
    public static void LoadVendors(XDocument doc, bool dbUpdate)
    {
      Dictionary<string, Vendor> vendors = new Dictionary<string, Vendor>();

      IEnumerable<XElement> vends = doc.Element("Vendors").Descendants("Vendor").Select(vendor => vendor);

      foreach (XElement vendor in vends)
      {
        Vendor vend = new Vendor();
        // A missing id, account, folder or name attribute throws here and aborts the whole load.
        vend.ID =                   vendor.Attribute("id").Value;
        vend.Account =              vendor.Attribute("account").Value;
        vend.Folder =               vendor.Attribute("folder").Value;
        vend.Name =                 vendor.Attribute("name").Value;

        vend.NotificationRecipients = new List<string>();
        // Every child element counts as a recipient, whatever its name.
        foreach (XElement emailElement in vendor.Elements())
        {
          vend.NotificationRecipients.Add(emailElement.Value);
        }

        // Add throws on a duplicate ID after normalizing, so " abc" and "ABC" collide and the load
        // aborts.
        vendors.Add(vend.ID.Trim().ToUpper(), vend);
      }

      VersionAndSettings Settings;
      SqlOptions options = new SqlOptions(X9Settings.ConnectionString);
      options.Log = new DBLogger();
      Settings = new VersionAndSettings();
      // The whole XML document is stored as the vendor settings, not the parsed list.
      Settings.Vendors = doc.ToString();
      DbVersion.SetSettings(options, Settings);

      // The cache is replaced only after the settings are saved, so a failed save leaves the old
      // vendors in place.
      m_vendors = vendors;
    }

    /// <summary>
    /// Check if a Vendor exists.
    /// </summary>
    /// <param name="id">The Vendor id.</param>
    /// <returns>True if found.</returns>
    public static bool VendorExists(string id)
    {
      // A null id throws here rather than returning false.
      string key = id.Trim().ToUpper();
      if (m_vendors.ContainsKey(key))
        return true;
      return false;
    }

    /// <summary>
    /// Get a Vendor object from an id.
    /// </summary>
    /// <param name="id">The Vendor code.</param>
    /// <returns>The Vendor object or null if not found.</returns>
    public static Vendor GetVendor(string id)
    {
      Vendor vendor = null;
      string key = id.Trim().ToUpper();
      if (m_vendors.ContainsKey(key))
      {
        vendor = m_vendors[key];
      }
      return vendor;
    }
  }
}
