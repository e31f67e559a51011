/*
 * Records which check features a verify request asks for and converts them to and from a
 * comma-separated string of 0 and 1 flags. The getter's AddOption calls fix the string order, and
 * the setter reads it back by position through the VerifyOption enum, so both must list features
 * in the same order. Count counts the 1 flags in that string for usage statistics. ImageType is
 * not part of the string.
 */
using System;
using System.Text;

namespace MelsaRia.WebServices.Verify
{
  public class VerifyOptions
  {
    public VerifyImageType ImageType { get; set; }
    //copies to CheckPayor
    public bool IncludePayee { get; set; }
    //copies to CheckDate
    public bool IncludeCheckDate { get; set; }
    //text from check "Pay Cash"
    public bool IncludeWrittenToCash { get; set; }
    //copies to Check Receipt
    public bool IncludeCashEquivalent { get; set; }
    //copies to SERIAL
    public bool IncludeSerial { get; set; }
    public bool IncludeCAR { get; set; }
    public bool IncludeLAR { get; set; }
    public bool IncludeMICR { get; set; }
    public bool IncludeImageQuality { get; set; }
    public bool IncludeSignatureExists { get; set; }
    public bool IncludeEndorsementExists { get; set; }
    public bool IncludeRestrictiveEndorsement { get; set; }
    public bool IncludePayor { get; set; }

    /// <summary>
    /// Each member's numeric value is its index in OptionsString; reordering or inserting members
    /// shifts every later flag.
    /// </summary>
    private enum VerifyOption
    {
      CAR, LAR, MICR, ImageQuality, SignatureExists, EndorsementExists,
      RestrictiveEndorsement, Payor, Payee, CheckDate, WrittenToCash,
      CashEquivalent, Serial
    }

    //used to track statistics about feature use - must match
    //VerifierDb "SELECT case substr(EndpointQuery, 2) ..." keyword order
    public int Count
    {
      get
      {
        int result = 0;
        // Rebuilds the string on each read; with only CAR and MICR set, the tokens are 1,0,1,0,...
        // and the count is 2.
        string[] tokens = OptionsString.Split(',');
        foreach (string token in tokens)
        {
          if (token == "1")
            result++;
        }
        return result;
      }
    }

    /// <summary>
    /// Convert.ToInt32 maps true to 1 and false to 0; only the last flag is written without a
    /// trailing comma, giving 13 tokens.
    /// </summary>
    private void AddOption(StringBuilder sb, bool include, bool last = false)
    {
      if (last)
      {
        sb.Append(Convert.ToInt32(include));
        return;
      }
      sb.AppendFormat("{0},", Convert.ToInt32(include));
    }

    private bool GetOption(string [] list, VerifyOption o)
    {
      // A short or null list leaves the absent flags false rather than failing.
      if (list == null || list.Length <= (int)o)
        return false;

      // Only the exact token "1" turns a flag on; "true", " 1" or "2" read as false.
      if (list[(int)o] != "1")
        return false;

      return true;
    }

    public string OptionsString
    {
      get
      {
        StringBuilder sb = new StringBuilder();
        AddOption(sb, IncludeCAR);
        AddOption(sb, IncludeLAR);
        AddOption(sb, IncludeMICR);
        AddOption(sb, IncludeImageQuality);
        AddOption(sb, IncludeSignatureExists);
        AddOption(sb, IncludeEndorsementExists);
        AddOption(sb, IncludeRestrictiveEndorsement);
        AddOption(sb, IncludePayor);
        AddOption(sb, IncludePayee);
        AddOption(sb, IncludeCheckDate);
        AddOption(sb, IncludeWrittenToCash);
        AddOption(sb, IncludeCashEquivalent);
        AddOption(sb, IncludeSerial, last: true);
        return sb.ToString();
      }
      set
      {
        // A null string leaves all flags unchanged, while any non-null string, even an empty one,
        // sets all 13.
        if (value != null)
        {
          string[] list = value.Split(',');
          IncludeCAR = GetOption(list, VerifyOption.CAR);
          IncludeLAR = GetOption(list, VerifyOption.LAR);
          IncludeMICR = GetOption(list, VerifyOption.MICR);
          IncludeImageQuality = GetOption(list, VerifyOption.ImageQuality);
          IncludeSignatureExists = GetOption(list, VerifyOption.SignatureExists);
          IncludeEndorsementExists = GetOption(list, VerifyOption.EndorsementExists);
          IncludeRestrictiveEndorsement = GetOption(list, VerifyOption.RestrictiveEndorsement);
          IncludePayor = GetOption(list, VerifyOption.Payor);
          IncludePayee = GetOption(list, VerifyOption.Payee);
          IncludeCheckDate = GetOption(list, VerifyOption.CheckDate);
          IncludeWrittenToCash = GetOption(list, VerifyOption.WrittenToCash);
          IncludeCashEquivalent = GetOption(list, VerifyOption.CashEquivalent);
          IncludeSerial = GetOption(list, VerifyOption.Serial);
        }
      }
    }
  }
}
