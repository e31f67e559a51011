/*
 * Data contracts and a channel client for a remote recognition job. A JobTask says which values to
 * read from a check image, and ExecuteJob sends it together with the image bytes and returns a
 * JobResult of values with confidences. The constructor picks the binding once from its strings.
 * Each ExecuteJob opens a new channel factory, closes it after a successful call, and aborts it
 * and rethrows on failure. The two subclasses only pass their arguments through.
 */
using System;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace MelsaRia.WebServices.VerifyDirect
{
  /// <summary>
  /// This is the service-side outcome of a job.
  /// </summary>
  public enum JobResultCode
  {
    Success = 0,
    Error,
    ServiceUnavailable
  }

  // yes / no / not determined, as the recognition service answers it
  public enum Boolean3
  {
    Unknown = 0,
    True,
    False
  }

  public static class Boolean3Ex
  {
    /// <summary>
    /// Unknown maps to null, True to true, and False or any other value to false.
    /// </summary>
    public static bool? ConvertFromBoolean3(this Boolean3 value)
    {
      if (value == Boolean3.Unknown)
        return null;
      return value == Boolean3.True;
    }
  }

  /// <summary>
  /// Says which fields the service should read; ExecuteJob overwrites ShowPI with the constructor's
  /// setting.
  /// </summary>
  [DataContract]
  public class JobTask
  {
    [DataMember] public bool IncludeCAR { get; set; }
    [DataMember] public decimal AmountHint { get; set; }
    [DataMember] public bool IncludeCheckDate { get; set; }
    [DataMember] public bool IncludePayor { get; set; }
    [DataMember] public bool IncludePayee { get; set; }
    [DataMember] public bool IncludeSignatureExists { get; set; }
    [DataMember] public bool IncludeSerial { get; set; }
    [DataMember] public bool ShowPI { get; set; }
  }

  [DataContract]
  public class JobResult
  {
    [DataMember] public JobResultCode ResultCode { get; set; }
    [DataMember] public string Message { get; set; }
    [DataMember] public decimal CARAmount { get; set; }
    [DataMember] public int CARConf { get; set; }
    [DataMember] public string CheckDate { get; set; }
    [DataMember] public int CheckDateConf { get; set; }
    [DataMember] public string Serial { get; set; }
    [DataMember] public int SerialConf { get; set; }
    /// <summary>
    /// Three-state, so a missing answer stays distinct from a no; ConvertFromBoolean3 turns it into
    /// a bool?.
    /// </summary>
    [DataMember] public Boolean3 SignatureExists { get; set; }
    [DataMember] public int SignatureExistsConf { get; set; }
    [DataMember] public string PayeeName { get; set; }
    [DataMember] public int PayeeNameConf { get; set; }
    [DataMember] public string PayorName { get; set; }
    [DataMember] public int PayorNameConf { get; set; }

    /// <summary>
    /// A JobResult built locally starts at Error rather than at Success, which is 0.
    /// </summary>
    public JobResult()
    {
      ResultCode = JobResultCode.Error;
    }
  }

  [ServiceContract(Namespace = "urn:orbograph:anywhere")]
  public interface IOrboAnyWhereJob
  {
    [OperationContract]
    JobResult ExecuteJob(JobTask task, byte[] image);
  }

  // WCF client of the Orbograph OrboAnyWhere service: binding, security and encoding from the
  // OrboBindingType / OrboSecurityMode / OrboMessageEncoding settings.
  public abstract class OrbographJob
  {
    private readonly bool _staticCredentials;
    private readonly bool _showPI;
    private readonly string _url;
    private readonly Binding _binding;

    protected OrbographJob(bool staticCredentials, bool showPI, string url, string bindingType, string securityMode, string messageEncoding)
    {
      _staticCredentials = staticCredentials;
      _showPI = showPI;
      _url = url;
      // Mtom is chosen only on a case-insensitive match; any other value, including null, gives
      // Text.
      bool mtom = string.Equals(messageEncoding, "Mtom", StringComparison.OrdinalIgnoreCase);
      // Any other binding name, including null, falls through to WSHttpBinding.
      if (string.Equals(bindingType, "basicHttpBinding", StringComparison.OrdinalIgnoreCase))
      {
        // securityMode must name a member of the chosen binding's mode enum, ignoring case, or
        // Enum.Parse throws from the constructor; for example, "transport" parses to Transport for
        // either binding.
        var basic = new BasicHttpBinding((BasicHttpSecurityMode)Enum.Parse(typeof(BasicHttpSecurityMode), securityMode, true));
        basic.MessageEncoding = mtom ? WSMessageEncoding.Mtom : WSMessageEncoding.Text;
        // Raised to the largest allowed size so that large replies are not rejected by the default
        // limit.
        basic.MaxReceivedMessageSize = int.MaxValue;
        _binding = basic;
      }
      else
      {
        var ws = new WSHttpBinding((SecurityMode)Enum.Parse(typeof(SecurityMode), securityMode, true));
        ws.MessageEncoding = mtom ? WSMessageEncoding.Mtom : WSMessageEncoding.Text;
        ws.MaxReceivedMessageSize = int.MaxValue;
        _binding = ws;
      }
    }

    public JobResult ExecuteJob(JobTask task, byte[] image)
    {
      task.ShowPI = _showPI;
      // Nothing is cached between jobs; each call builds its own factory.
      var factory = new ChannelFactory<IOrboAnyWhereJob>(_binding, new EndpointAddress(_url));
      // without static credentials the service sees the process's Windows identity
      if (!_staticCredentials)
        factory.Credentials.Windows.AllowedImpersonationLevel = System.Security.Principal.TokenImpersonationLevel.Identification;
      try
      {
        IOrboAnyWhereJob channel = factory.CreateChannel();
        JobResult result = channel.ExecuteJob(task, image);
        // Close runs only after a successful call, because closing a faulted factory throws; on
        // any exception the catch aborts instead.
        factory.Close();
        return result;
      }
      catch
      {
        factory.Abort();
        throw;
      }
    }
  }

  public class OrbographJob16 : OrbographJob
  {
    public OrbographJob16(bool staticCredentials, bool showPI, string url, string bindingType, string securityMode, string messageEncoding)
      : base(staticCredentials, showPI, url, bindingType, securityMode, messageEncoding) { }
  }

  public class OrbographJob4x : OrbographJob
  {
    public OrbographJob4x(bool staticCredentials, bool showPI, string url, string bindingType, string securityMode, string messageEncoding)
      : base(staticCredentials, showPI, url, bindingType, securityMode, messageEncoding) { }
  }
}
