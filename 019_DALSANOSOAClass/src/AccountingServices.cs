/*
 * Wraps the accounting SOA: the constructor reads its settings from an XML config and creates the
 * SOAP proxy only when an address is given. Every public operation that reaches the SOA first
 * checks IsOnline, then goes through Call, which runs Invoke, hands the operation and string
 * arguments to the proxy and turns the JSON reply into a root type with
 * DataContractJsonSerializer. A status code of "0" in the reply header means success throughout.
 * Holds this client places carry HoldDescription, which is how inquiries and cancellations tell
 * them from manual holds.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml.Linq;

namespace DALSANO_SOA_Class
{
  /// <summary>
  /// Client of the accounting SOA. Each call is a SOAP request whose reply carries one of the
  /// JSON roots of this assembly (MINEVELResponseHeader + payload). A SOAP fault reaches the caller
  /// as a SoapException. The settings come from the config file given to the constructor
  /// (appSettings: SOAUrl, TRACE, SOAHealthAccount, BusinessDayHoldPeriod, TimeoutMs).
  /// </summary>
  public class AccountingServices
  {
    /// <summary>Description the SOA gets for holds placed by this client; any other hold is a manual one.</summary>
    private const string HoldDescription = "X9 RETURN ITEM HOLD";

    /// <summary>
    /// One account of the member as GetPartyAccounts lists it.
    /// </summary>
    public class AccountListClass
    {
      public string number { get; set; }
      public string type { get; set; }
      public string subtype { get; set; }
    }

    public class MemberInfoClass
    {
      public string fullname { get; set; }
      public string address1 { get; set; }
      public string address2 { get; set; }
      public string address3 { get; set; }
      public string address4 { get; set; }
      public string city { get; set; }
      public string stateprovince { get; set; }
      public string postalcode { get; set; }
      public string countrycode { get; set; }
    }

    /// <summary>
    /// Result of AccountInquiry; offline or for a missing account it comes back with AccountFound
    /// false, zero balances, false flags, a MemberInfo with null fields and an empty AccountList.
    /// </summary>
    public class AccountInqResult
    {
      public bool AccountFound { get; set; }
      public string AccountType { get; set; }
      public string AccountSubType { get; set; }
      public string AccessNumber { get; set; }
      public double Available { get; set; }
      public double Closing { get; set; }
      public string ProductCode { get; set; }
      public string PaymentDueDate { get; set; }
      public bool ChargedOffStatus { get; set; }
      public bool ClosedStatus { get; set; }
      public bool CreditOnlyStatus { get; set; }
      public bool ManualHoldFound { get; set; }
      public bool SplitPaymentSuspect { get; set; }
      public MemberInfoClass MemberInfo { get; set; } = new MemberInfoClass();
      public List<AccountListClass> AccountList { get; set; } = new List<AccountListClass>();
    }

    /// <summary>
    /// Null when the config has no SOAUrl; that null is the offline state IsOnline reports, and
    /// Invoke must not be reached while it is null.
    /// </summary>
    private readonly AccountingSoapClient m_Client;
    private readonly string m_WorkFolder;

    /// <summary>Log the SOAP calls to SOA_Trace.log in the work folder.</summary>
    public bool Enable_SOA_Trace { get; set; }
    /// <summary>Trace the results to the caller's log (config TRACE).</summary>
    public bool TRACE { get; private set; }
    public string SOAHealthAccount { get; private set; }
    public int BusinessDayHoldPeriod { get; private set; }

    public AccountingServices(string configFile, bool trace, string workFolder)
    {
      // Takes every appSettings add element into a key/value map that ignores case; a key
      // repeated, even in another case, makes ToDictionary throw.
      var settings = XDocument.Load(configFile).Descendants("appSettings").Elements("add")
          .ToDictionary(e => (string)e.Attribute("key"), e => (string)e.Attribute("value"), StringComparer.OrdinalIgnoreCase);
      string Setting(string key, string def) => settings.TryGetValue(key, out var v) && !string.IsNullOrEmpty(v) ? v : def;

      Enable_SOA_Trace = trace;
      m_WorkFolder = workFolder;
      // Only the text "true", in any case, turns TRACE on; anything else, such as "1" or "yes",
      // leaves it off.
      TRACE = string.Equals(Setting("TRACE", "false"), "true", StringComparison.OrdinalIgnoreCase);
      SOAHealthAccount = Setting("SOAHealthAccount", null);
      // int.Parse throws FormatException when the setting is present but not a whole number.
      BusinessDayHoldPeriod = int.Parse(Setting("BusinessDayHoldPeriod", "5"), CultureInfo.InvariantCulture);
      string url = Setting("SOAUrl", null);
      if (url != null)
        m_Client = new AccountingSoapClient { Url = url, Timeout = int.Parse(Setting("TimeoutMs", "30000"), CultureInfo.InvariantCulture) };
    }

    /// <summary>True when a SOA address is configured; offline, nothing is found and nothing is posted.</summary>
    public bool IsOnline()
    {
      return m_Client != null;
    }

    public AccountInqResult AccountInquiry(string RRN, string account, double amount, string channel, string OriginalPresentedCashLetterDate, string previousBusinessDate)
    {
      var result = new AccountInqResult();
      if (!IsOnline())
        return result;

      // A failed status or an empty account leaves the result as created, with AccountFound false.
      var acct = Call<CCAccountRoot>("GetAccount", account);
      if (!IsSuccess(acct.MINEVELResponseHeader) || acct.CCAccount == null)
        return result;

      CCAccount cc = acct.CCAccount;
      result.AccountFound = true;
      result.AccountType = cc.accountType;
      result.AccessNumber = cc.accessNumber;
      result.Available = ParseAmount(cc.availableBalance);
      result.Closing = ParseAmount(cc.ledgerBalance);
      result.ProductCode = cc.productId;
      result.PaymentDueDate = cc.nextPaymentDate;
      result.ClosedStatus = IsStatus(cc, "Closed");
      result.ChargedOffStatus = IsStatus(cc, "ChargedOff");
      result.CreditOnlyStatus = IsStatus(cc, "CreditOnly");
      // Any hold whose description differs from HoldDescription counts as manual, e.g. holds "X9
      // RETURN ITEM HOLD" and "OTHER" give true, a lone "X9 RETURN ITEM HOLD" gives false.
      result.ManualHoldFound = GetHolds(account).Any(h => h.holdDescription != HoldDescription);

      // Without an access number the party and member lookups are skipped, leaving AccountList
      // empty, AccountSubType null, SplitPaymentSuspect false and MemberInfo blank.
      if (!string.IsNullOrEmpty(cc.accessNumber))
      {
        var party = Call<PartyAccountRoot>("GetPartyAccounts", cc.accessNumber);
        // Party and member replies are used without a status check, and a null account list counts
        // as empty; for the split check an MTG account whose party also holds a LOC counts two
        // loans and is flagged, while one MTG beside savings accounts is not.
        foreach (Account a in party.Accounts ?? new List<Account>())
        {
          result.AccountList.Add(new AccountListClass { number = a.accountNumber, type = a.accountType, subtype = a.accountSubType });
          if (a.accountNumber == cc.accountNumber)
            result.AccountSubType = a.accountSubType;
        }
        // A payment that could be meant for more than one loan of the member.
        result.SplitPaymentSuspect = IsLoan(cc.accountType) && (party.Accounts ?? new List<Account>()).Count(a => IsLoan(a.accountType)) > 1;

        Member member = Call<MemberRoot>("GetMember", cc.accessNumber).member;
        if (member != null)
        {
          // The name falls back from a person's full name to an organization name to floatName,
          // the first that is non-null.
          result.MemberInfo.fullname = member.personData?.fullName ?? member.organizationData?.orgName ?? member.floatName;
          // Only the first postal address is copied; a member with none leaves the address fields
          // null.
          Address address = member.postalAddress?.FirstOrDefault();
          if (address != null)
          {
            result.MemberInfo.address1 = address.addressLine1;
            result.MemberInfo.address2 = address.addressLine2;
            result.MemberInfo.address3 = address.addressLine3;
            result.MemberInfo.address4 = address.addressLine4;
            result.MemberInfo.city = address.city;
            result.MemberInfo.stateprovince = address.stateProvince;
            result.MemberInfo.postalcode = address.postalCode;
            result.MemberInfo.countrycode = address.countryCode;
          }
        }
      }
      return result;
    }

    /// <summary>Balances and holds of an account; false when it is not found.</summary>
    public bool AcctInqRq(string account, ref double available, ref double closing, ref string holddescription, ref bool hasmanualhold, ref bool closingbalance)
    {
      // On any false return the ref arguments keep the values the caller passed in.
      if (!IsOnline())
        return false;
      var acct = Call<CCAccountRoot>("GetAccount", account);
      if (!IsSuccess(acct.MINEVELResponseHeader) || acct.CCAccount == null)
        return false;

      available = ParseAmount(acct.CCAccount.availableBalance);
      closing = ParseAmount(acct.CCAccount.ledgerBalance);
      closingbalance = IsStatus(acct.CCAccount, "Closed");
      List<AccountHoldRecord> holds = GetHolds(account);
      // All hold descriptions, this client's and manual ones, are joined with "; "; no holds give
      // an empty string.
      holddescription = string.Join("; ", holds.Select(h => h.holdDescription));
      hasmanualhold = holds.Any(h => h.holdDescription != HoldDescription);
      return true;
    }

    /// <summary>
    /// Moves the check amount between the member account and the general ledger (debit takes it from
    /// the member), then charges the fee to the member and credits the fee ledger.
    /// </summary>
    public bool AdjustMemberAccount(string RRN, bool debit, string memberaccount, string accessnumber, double checkamount, string ledgeraccount, string costcenter, double feeamount, string feeledgeraccount, string feecostcenter, string JVDescription, ref string blastresultcode)
    {
      if (!IsOnline())
        return false;
      string description = JVDescription + " " + RRN;
      // Debit sends the amount negated, e.g. a 100.00 debit posts -100.00 and a credit posts
      // 100.00, against the same ledger account and cost center.
      Status status = Post(memberaccount, accessnumber, debit ? -checkamount : checkamount, description, ledgeraccount, costcenter);
      // The fee is posted only after the check posting succeeds and only when positive, and is
      // always charged to the member; if the fee posting then fails, the check posting stays in
      // place and the fee's status code is returned.
      if (status?.statusCode == "0" && feeamount > 0)
        status = Post(memberaccount, accessnumber, -feeamount, "FEE " + description, feeledgeraccount, feecostcenter);
      blastresultcode = status?.statusCode ?? "";
      return status?.statusCode == "0";
    }

    /// <summary>An information-only (zero amount) posting on the account.</summary>
    public bool MemoPostFYI(string account, string access, string memo)
    {
      return IsOnline() && Post(account, access, 0, memo, "", "")?.statusCode == "0";
    }

    public bool isBusinessDay(DateTime date)
    {
      if (!IsOnline())
        return false;
      // Only the exact reply text "true" counts as a business day; offline the answer is false.
      return Invoke("IsBusinessDay", date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)) == "true";
    }

    /// <summary>Bank name of a routing number; the number itself when the SOA does not know it.</summary>
    public string BankLookUp(string routingNumber)
    {
      if (!IsOnline())
        return routingNumber;
      string name = Invoke("BankLookUp", routingNumber);
      return string.IsNullOrEmpty(name) ? routingNumber : name;
    }

    public bool placeHoldrq(string account, double checkamount, int days)
    {
      if (!IsOnline())
        return false;
      // The hold is tagged with HoldDescription so later inquiries and cancelHoldrq treat it as
      // this client's rather than a manual hold.
      var reply = Call<ResponsHeaderRoot>("PlaceHold", account, FormatAmount(checkamount), days.ToString(CultureInfo.InvariantCulture), HoldDescription);
      return IsSuccess(reply.MINEVELResponseHeader);
    }

    /// <summary>Cancels a hold of that amount: this client's hold, or a manual one when manualHold.</summary>
    public bool cancelHoldrq(string account, double checkamount, bool manualHold)
    {
      if (!IsOnline())
        return false;
      // manualHold false matches only holds tagged with HoldDescription, true only the others; the
      // amount must agree within half a cent, e.g. a 25.00 hold matches 25.004 but not 25.01. Only
      // the first match is cancelled, and none found returns false without calling CancelHold.
      AccountHoldRecord hold = GetHolds(account).FirstOrDefault(h =>
          (h.holdDescription == HoldDescription) != manualHold && Math.Abs(ParseAmount(h.holdAmount) - checkamount) < 0.005);
      if (hold == null)
        return false;
      var reply = Call<ResponsHeaderRoot>("CancelHold", account, hold.accountHoldId);
      return IsSuccess(reply.MINEVELResponseHeader);
    }

    /// <summary>Debits and credits one cent on the health account; false with the reason when either fails.</summary>
    public bool isSOAHealthy(ref string errordescription)
    {
      try
      {
        // Offline, a missing health account and any SOA or network exception all end in the catch,
        // which returns false with the message.
        if (!IsOnline())
          throw new Exception("SOA is offline");
        if (string.IsNullOrEmpty(SOAHealthAccount))
          throw new Exception("No SOAHealthAccount in the SOA config");
        // The cent is debited first and credited back, so two successes leave the balance
        // unchanged; if the credit fails after the debit, the account stays one cent lower.
        foreach (double amount in new[] { -0.01, 0.01 })
        {
          Status status = Post(SOAHealthAccount, "", amount, "SOA HEALTH CHECK", "", "");
          if (status?.statusCode != "0")
            throw new Exception(status?.statusDesc ?? "No status returned");
        }
        return true;
      }
      catch (Exception ex)
      {
        errordescription = ex.Message;
        return false;
      }
    }

    private List<AccountHoldRecord> GetHolds(string account)
    {
      // A reply with no hold records becomes an empty list, so callers can use Any, FirstOrDefault
      // and Join without null checks.
      return Call<AccountHoldRoot>("GetAccountHolds", account).accountHoldRecords ?? new List<AccountHoldRecord>();
    }

    private Status Post(string account, string access, double amount, string description, string ledger, string costcenter)
    {
      // Null text arguments are sent as empty strings, and the amount goes out with two decimals.
      var reply = Call<AccountTransactionRoot>("PostTransaction", account, access ?? "", FormatAmount(amount), description ?? "", ledger ?? "", costcenter ?? "");
      return GetStatus(reply.MINEVELResponseHeader);
    }

    private static bool IsLoan(string accountType)
    {
      return accountType == "MTG" || accountType == "CLA" || accountType == "LOC";
    }

    private static bool IsStatus(CCAccount cc, string status)
    {
      return string.Equals(cc.accountStatus, status, StringComparison.OrdinalIgnoreCase);
    }

    private static Status GetStatus(MINEVELResponseHeader header)
    {
      // Replies may carry the status under either property casing; the capitalised one wins, and a
      // null header gives null, which every caller treats as failure.
      return header?.Status ?? header?.status;
    }

    private static bool IsSuccess(MINEVELResponseHeader header)
    {
      return GetStatus(header)?.statusCode == "0";
    }

    private static double ParseAmount(string amount)
    {
      // Invariant culture with NumberStyles.Float: "1234.5" gives 1234.5, but "1,234.50" has a
      // thousands separator Float does not allow and, like null or other unparsable text, gives 0.
      return double.TryParse(amount, NumberStyles.Float, CultureInfo.InvariantCulture, out double d) ? d : 0;
    }

    private static string FormatAmount(double amount)
    {
      // Rounded to two places in invariant culture, e.g. -0.01 becomes "-0.01" and 100 becomes
      // "100.00".
      return amount.ToString("0.00", CultureInfo.InvariantCulture);
    }

    private T Call<T>(string operation, params string[] args)
    {
      string json = Invoke(operation, args);
      using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(json)))
        return (T)new DataContractJsonSerializer(typeof(T)).ReadObject(stream);
    }

    private string Invoke(string operation, params string[] args)
    {
      // Precondition: the service is online, since m_Client is used without a null check.
      string reply = m_Client.Call(operation, args);
      // When tracing is on and a work folder is set, each call appends one timestamped line with
      // the operation, its arguments and the raw reply.
      if (Enable_SOA_Trace && !string.IsNullOrEmpty(m_WorkFolder))
        File.AppendAllText(Path.Combine(m_WorkFolder, "SOA_Trace.log"),
            string.Format("{0:yyyy-MM-dd HH:mm:ss} {1}({2}) => {3}{4}", DateTime.Now, operation, string.Join(", ", args), reply, Environment.NewLine));
      return reply;
    }

    /// <summary>The SOAP proxy: document/literal operations that return the JSON reply as a string.</summary>
    [WebServiceBinding(Name = "AccountingSoap", Namespace = Ns)]
    public class AccountingSoapClient : SoapHttpClientProtocol
    {
      internal const string Ns = "urn:dalsano-soa:accounting";

      internal string Call(string operation, string[] args)
      {
        // The base Invoke finds the proxy method named by operation and uses its
        // SoapDocumentMethod attribute, so operation must match one of the methods below and args
        // must match its parameters; the reply string is the first element of the returned array.
        return (string)Invoke(operation, args)[0];
      }

      [SoapDocumentMethod(Ns + "/GetAccount", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
      public string GetAccount(string accountNumber) { return Call("GetAccount", new[] { accountNumber }); }

      [SoapDocumentMethod(Ns + "/GetPartyAccounts", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
      public string GetPartyAccounts(string accessNumber) { return Call("GetPartyAccounts", new[] { accessNumber }); }

      [SoapDocumentMethod(Ns + "/GetMember", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
      public string GetMember(string accessNumber) { return Call("GetMember", new[] { accessNumber }); }

      [SoapDocumentMethod(Ns + "/GetAccountHolds", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
      public string GetAccountHolds(string accountNumber) { return Call("GetAccountHolds", new[] { accountNumber }); }

      [SoapDocumentMethod(Ns + "/PlaceHold", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
      public string PlaceHold(string accountNumber, string holdAmount, string holdDays, string holdDescription) { return Call("PlaceHold", new[] { accountNumber, holdAmount, holdDays, holdDescription }); }

      [SoapDocumentMethod(Ns + "/CancelHold", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
      public string CancelHold(string accountNumber, string accountHoldId) { return Call("CancelHold", new[] { accountNumber, accountHoldId }); }

      [SoapDocumentMethod(Ns + "/PostTransaction", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
      public string PostTransaction(string accountNumber, string accessNumber, string amount, string description, string ledgerAccount, string costCenter) { return Call("PostTransaction", new[] { accountNumber, accessNumber, amount, description, ledgerAccount, costCenter }); }

      [SoapDocumentMethod(Ns + "/IsBusinessDay", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
      public string IsBusinessDay(string date) { return Call("IsBusinessDay", new[] { date }); }

      [SoapDocumentMethod(Ns + "/BankLookUp", RequestNamespace = Ns, ResponseNamespace = Ns, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
      public string BankLookUp(string routingNumber) { return Call("BankLookUp", new[] { routingNumber }); }
    }
  }
}
