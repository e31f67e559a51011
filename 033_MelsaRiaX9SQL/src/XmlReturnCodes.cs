using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using MelsaRia.Internal.Extensions;
using MelsaRia.Tools;
using MelsaRia.X9SQL.Database;

namespace MelsaRia.X9SQL
{
  /// <summary>
  /// Caches return codes in memory by lookup key, with a second table keyed by the return code
  /// character alone for lookups that have no catalyst code match.
  /// </summary>
  internal static class XmlReturnCodes
  {
    private static Dictionary<string, ReturnCode> m_returnReasons;
    private static Dictionary<char, ReturnCode> m_returnReasonsFRB;
    private static string m_returnPath;

    static XmlReturnCodes()
    {
      m_returnReasons = new Dictionary<string, ReturnCode>();
      m_returnReasonsFRB = new Dictionary<char, ReturnCode>();
    }

    /// <summary>
    /// Get the list of return code objects.
    /// </summary>
    public static List<ReturnCode> ReturnCodes
    {
      get { return new List<ReturnCode>(m_returnReasons.Values); }
    }

    /// <summary>
    /// Load the return code information from the database.
    /// </summary>
    public static void LoadFromDb()
    {
      SqlOptions options = DbCommon.GetOptions();
      try
      {
        m_returnReasons.Clear();
        m_returnReasonsFRB.Clear();
        // Both caches are replaced by the out arguments. Clearing first means a failed load leaves
        // empty caches rather than stale ones.
        DbReturnCode.LoadFromDb(options, out m_returnReasons, out m_returnReasonsFRB);
      }
      catch (Exception ex)
      {
        throw new Exception("Unable to load return codes from database", ex);
      }
    }

    /// <summary>
    /// Load the return code information from the file to the database.
    /// </summary>
    public static void SaveToDb(string value)
    {
      m_returnPath = value;
      try
      {
        XDocument doc = XmlCommon.LoadFile(value, "ReturnReasonCodes");
        LoadCodes(doc);
      }
      catch (Exception ex)
      {
        // Only the inner message is kept, so callers see the file or parse error text but not its
        // stack.
        throw new Exception("Unable to load return codes from file. " + ex.Message);
      }
    }

    /// <summary>
    /// Build the lookup key for the dictionary searches.
    /// </summary>
    /// <param name="code">The return code.</param>
    /// <param name="catCode">The catalyst code.</param>
    /// <returns>The combined lookup key string.</returns>
    private static string GetKey(char? code, string catCode)
    {
      return X9ReturnClient.GetKey(code, catCode);
    }

    /// <summary>
    /// Get a return code object from the return code and catalyst code.
    /// </summary>
    /// <param name="code">The return code.</param>
    /// <param name="catCode">The catalyst code.</param>
    /// <returns>The return code object or an empty return code object if nothing found.</returns>
    public static ReturnCode GetReturnCode(
      char? code, string catCode)
    {
      ReturnCode returnCode = null;
      if ((code != null) && (catCode != null) && (catCode.Length > 0))
      {
        string key = GetKey(code, catCode);
        if (m_returnReasons.ContainsKey(key))
        {
          returnCode = m_returnReasons[key];
        }
      }
      // This falls back to a lookup by code character alone when there is no catalyst code or no
      // keyed match.
      if ((returnCode == null) && (code != null) && m_returnReasonsFRB.ContainsKey((char)code))
      {
        returnCode = m_returnReasonsFRB[(char)code];
      }
      // Unknown codes get a placeholder whose description is the code itself, so callers of this
      // overload never receive null. For example, an unknown 'Q' yields the description "Q".
      if (returnCode == null)
      {
        returnCode = new ReturnCode();
        returnCode.Code = code == null ? ' ' : (char)code;
        returnCode.Description = returnCode.Code.ToString();
        if (returnCode.CatalystCode != null)
          returnCode.Description += " " + returnCode.CatalystCode;
      }

      return returnCode;
    }

    /// <summary>
    /// Get a return code object from a lookup key.
    /// </summary>
    /// <param name="key">The lookup key.</param>
    /// <returns>The return code object or null if not found.</returns>
    public static ReturnCode GetReturnCode(string key)
    {
      ReturnCode returnCode = null;
      if (key != null)
      {
        if (m_returnReasons.ContainsKey(key))
        {
          returnCode = m_returnReasons[key];
        }
        // This falls back to the first character of the key, so a key that starts with a known
        // code still resolves.
        if (returnCode == null && key.Length > 0 && m_returnReasonsFRB.ContainsKey(key[0]))
        {
          returnCode = m_returnReasonsFRB[key[0]];
        }
      }
      return returnCode;
    }

    /// <summary>
    /// Find the return code description from the key values.
    /// </summary>
    /// <param name="code">The return code.</param>
    /// <param name="catCode">The catalyst code.</param>
    /// <returns>The return code description or a string of the key if not found.</returns>
    public static string GetReason(char? code, string catCode)
    {
      DBLogger log = new DBLogger();
      string reason = "";
      try
      {
        ReturnCode returnCode = GetReturnCode(code, catCode);
        if (returnCode == null)
          reason = GetKey(code, catCode);
        else
          reason = returnCode.Description;
      }
      catch (Exception ex)
      {
        // On failure the error is logged and the empty string is returned.
        log.LogErrorMessage(ex, "Unable to get reason code for " + GetKey(code, catCode));
      }
      return reason;
    }

    /// <summary>
    /// Returns the code of the first return code whose catalyst code matches exactly, or null when
    /// the argument is null or there is no match.
    /// </summary>
    public static char? ConvertFromCatalystCode(string catcode)
    {
      char? retcode = null;

      if (catcode != null)
      {
        foreach (ReturnCode rc in ReturnCodes)
        {
          if (rc.CatalystCode == catcode)
          {
            retcode = rc.Code;
            break;
          }
        }
      }
      return retcode;
    }

    /// <summary>
    /// Find the little version of return code description.
    /// </summary>
    /// <param name="code">The return code.</param>
    /// <param name="catCode">The catalyst code.</param>
    /// <returns>The little version of return code description.</returns>
    public static string GetShortReason(char? code, string catCode)
    {
      ReturnCode returnCode = GetReturnCode(code, catCode);
      if (returnCode == null)
        return code.GetValueOrDefault(' ').ToString();
      return returnCode.ShortDescription;
    }

    /// <summary>
    /// Load the return codes from the Xml document.
    /// </summary>
    /// <param name="returns">The Xml document.</param>
    private static void LoadCodes(XDocument returns)
    {
      Dictionary<string, ReturnCode> returnReasons = new Dictionary<string, ReturnCode>();

      // Descendants also picks up nested ReturnReasonCode elements, not only direct children.
      IEnumerable<XElement> rets = returns.Element("ReturnReasonCodes").Descendants("ReturnReasonCode").Select(code => code);

      SqlOptions options = DbCommon.GetOptions();
      // The stored rows are deleted and the new rows added in one transaction. If an element further
      // down fails, it is rolled back, so the database keeps its previous rows, as the in-memory
      // cache keeps its previous contents.
      options.Connection.BeginTransaction();
      try
      {
        DbReturnCode.DeleteAll(options);

        foreach (XElement rc in rets)
        {
          ReturnCode ret = new ReturnCode();
          // This throws if the code attribute is missing or empty. Only the first character is kept.
          ret.Code = rc.Attribute("code").Value[0];
          ret.Description = rc.AttributeAsString("description");
          ret.CatalystCode = rc.AttributeAsString("catcode");
          ret.ShortDescription = rc.AttributeAsString("type");
          string key = GetKey(ret.Code, ret.CatalystCode);
          DbReturnCode.Add(options, ret);
          // With duplicate keys the later element wins in the cache, but each one is still added to
          // the database.
          returnReasons[key] = ret;
        }
        options.Connection.EndTransaction(true);
      }
      catch
      {
        options.Connection.EndTransaction(false);
        throw;
      }

      // Only the keyed cache is swapped here. The code-only cache keeps whatever the last database
      // load put there.
      m_returnReasons = returnReasons;
    }
  }
}
