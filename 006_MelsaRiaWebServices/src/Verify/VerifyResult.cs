/*
 * Models the outcome of verifying one item, with each check held as a typed field read from an XML
 * response. Every field finds the first element of its given name and takes that element's
 * confidence attribute and text as Confidence and Message. The subclass then reads the element's
 * result attribute as a bool, number, date or string. A field counts as having a value only when
 * Confidence is above zero, which ValueOrNull reflects. VerifyResult groups these fields with the
 * return code, messages, copied context and raw response text.
 */
using System.Xml.Linq;
using MelsaRia.Internal.Extensions;
using MelsaRia.Tools.Extensions;

namespace MelsaRia.WebServices.Verify
{
  /// <summary>
  /// Base for typed fields; subclasses add a Value and call the base Populate first to locate the
  /// element.
  /// </summary>
  public abstract class VerifyField
  {
    public int Confidence { get; set; }
    /// <summary>
    /// A Confidence of zero or below, which is what a missing element leaves, means the field holds
    /// no value.
    /// </summary>
    public bool HasValue { get { return Confidence > 0; } }
    public string Message { get; set; }

    internal XElement Populate(XDocument xDoc, string descendant)
    {
      // Resets Confidence and Message first, so a null document or an absent element leaves the
      // field empty; the subclass Value is not reset here.
      this.Confidence = 0;
      this.Message = "";

      if (xDoc == null) return null;

      XElement xe = xDoc.FirstDescendant(descendant);
      if (xe != null)
      {
        // For an element with confidence="85" and result="12.5", a money field ends with
        // Confidence 85, Value 12.5 and HasValue true.
        Confidence = xe.AttributeAsInt("confidence", 0);
        // XElement.Value joins the text of the element and all of its descendants.
        Message = xe.Value;
      }
      return xe;
    }
  }

  public class VerifyBoolField : VerifyField
  {
    public bool? ValueOrNull
    {
      get
      {
        // Returns null whenever confidence is zero, even if the element had a result attribute.
        if (!HasValue)
          return null;
        return Value;
      }
    }
    public bool Value { get; set; }

    /// <summary>
    /// Hides the base Populate, calls it explicitly, and then reads the result attribute with false
    /// as the fallback.
    /// </summary>
    internal void Populate(XDocument xDoc, string descendant)
    {
      XElement xe = base.Populate(xDoc, descendant);
      if (xe != null)
      {
        Value = xe.AttributeAsBool("result", false);
      }
    }

    /// <summary>
    /// Fields populate themselves on construction; a null document yields an empty field.
    /// </summary>
    public VerifyBoolField(XDocument xDoc, string descendant)
    {
      Populate(xDoc, descendant);
    }
  }

  public class VerifyMoneyField : VerifyField
  {
    public double Value { get; set; }
    public double? ValueOrNull
    {
      get
      {
        if (!HasValue)
          return null;
        return Value;
      }
    }
    internal void Populate(XDocument xDoc, string descendant)
    {
        XElement xe = base.Populate(xDoc, descendant);
        if (xe != null)
        {
            Value = xe.AttributeAsDouble("result", 0);
        }
   }

    public VerifyMoneyField(XDocument xDoc, string descendant)
    {
      Populate(xDoc, descendant);
    }
  }

  public class VerifyDateField : VerifyField
  {
    public System.DateTime? Value { get; set; }
    /// <summary>
    /// Unlike the other field types, ValueOrNull here returns Value whatever the confidence.
    /// </summary>
    public System.DateTime? ValueOrNull { get { return Value; } }
    internal void Populate(XDocument xDoc, string descendant)
    {
      XElement xe = base.Populate(xDoc, descendant);
      if (xe != null)
      {
        // No fallback argument is passed here, unlike the other field types.
        Value = xe.AttributeAsDateTime("result");
      }

    }

    public VerifyDateField(XDocument xDoc, string descendant)
    {
      Populate(xDoc, descendant);
    }
  }

  public class VerifyTextField : VerifyField
  {
    public string Value { get; set; }
    public string ValueOrNull
    {
      get
      {
        if (!HasValue)
          return null;
        return Value;
      }
    }
    internal void Populate(XDocument xDoc, string descendant)
    {
      XElement xe = base.Populate(xDoc, descendant);
      if (xe != null)
      {
        // Falls back to an empty string.
        Value = xe.AttributeAsString("result", "");
      }

    }

    public VerifyTextField(XDocument xDoc, string descendant)
    {
      Populate(xDoc, descendant);
    }
  }

  public class VerifyResult
  {
    /// <summary>
    /// Depends only on RawResult being non-empty, not on any field having a value.
    /// </summary>
    public bool ResultsFound { get { return !string.IsNullOrEmpty(RawResult); } }
    //assume ok at start
    public VerifyReturnCode ReturnCode { get; set; }
    //my friendly error message
    public string Message { get; set; }
    //exceptions and technical issues
    public string TechyMessage { get; set; }
    //copied from input
    public VerifyContext Context { get; set; }

    public VerifyMoneyField CAR { get; set; }
    public VerifyMoneyField LAR { get; set; }
    public VerifyDateField CheckDate { get; set; }//just check date field
    public MicrFields Micr { get; set; }
    public PayorFields Payor { get; set; } //for Business check ('typed' alignment)
    public VerifyTextField PayeeName { get; set; }
    //teller check, cashiers check, money order
    public VerifyTextField Serial { get; set; }

    public VerifyBoolField SignatureExists { get; set; }

    public VerifyBoolField HasExcessiveSpots { get; set; }
    public VerifyBoolField ExceedsMaxCompressedSize { get; set; }
    public VerifyBoolField ExceedsMaxSize { get; set; }
    public VerifyBoolField ExceedsMinCompressedSize { get; set; }
    public VerifyBoolField ExceedsMinSize { get; set; }
    public VerifyBoolField IsTooBright { get; set; }
    public VerifyBoolField IsTooDark { get; set; }
    public VerifyBoolField IsUpsideDown { get; set; }

    public VerifyBoolField EndorsementExists { get; set; }
    //just the Pay Cash string is so used
    public VerifyBoolField IsWrittenToCash { get; set; }
    public VerifyBoolField RestrictiveEndorsementExists { get; set; }

    public VerifyBoolField HasExcessiveSpotsRear { get; set; }
    public VerifyBoolField ExceedsMaxCompressedSizeRear { get; set; }
    public VerifyBoolField ExceedsMaxSizeRear { get; set; }
    public VerifyBoolField ExceedsMinCompressedSizeRear { get; set; }
    public VerifyBoolField ExceedsMinSizeRear { get; set; }
    public VerifyBoolField IsTooBrightRear { get; set; }
    public VerifyBoolField IsTooDarkRear { get; set; }
    public VerifyBoolField HasLongStreaksRear { get; set; }

    public VerifyBoolField HasCarbonStrip { get; set; }
    public VerifyBoolField HasDogsEar { get; set; }
    public VerifyBoolField IsFramingError { get; set; }
    public VerifyBoolField HasLongStreaks { get; set; }
    public VerifyBoolField IsPiggyback { get; set; }
    public VerifyBoolField IsSkew { get; set; }
    public VerifyBoolField HasTornEdges { get; set; }

    public string RawResult { get; set; }

    /// <summary>
    /// Leaves every field null; reading a member of a field that has not been assigned throws
    /// NullReferenceException.
    /// </summary>
    public VerifyResult() { }

    /// <summary>
    /// Groups the MICR line and its parsed parts, each read as its own field.
    /// </summary>
    public class MicrFields
    {
      public VerifyTextField MicrLine { get; set; }
      public VerifyTextField Routing { get; set; }
      public VerifyTextField Account { get; set; }
      public VerifyTextField CheckNum { get; set; }
      public VerifyMoneyField Amount { get; set; }
      public VerifyTextField TransCode { get; set; }
    }
    /// <summary>
    /// Payor details, each item a separate text field with its own confidence.
    /// </summary>
    public class PayorFields
    {
      public VerifyTextField Name { get; set; }
      public VerifyTextField Name2 { get; set; }
      public VerifyTextField Street { get; set; }
      public VerifyTextField Apt { get; set; }
      public VerifyTextField State { get; set; }
      public VerifyTextField Zip { get; set; }
      public VerifyTextField Email { get; set; }
      public VerifyTextField Phone { get; set; }
      public VerifyTextField Fax { get; set; }
      public VerifyTextField PoBox { get; set; }
      public VerifyTextField Ssn { get; set; }
      public VerifyTextField Ssn2 { get; set; }
      public VerifyTextField Dob { get; set; }
      public VerifyTextField Dob2 { get; set; }
      public VerifyTextField DriverLicense { get; set; }
      public VerifyTextField DriverLicense2 { get; set; }
    }
  }
}
