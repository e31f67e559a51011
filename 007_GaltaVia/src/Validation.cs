/*
 * Server-side checks for ASP.NET CustomValidator controls. Each *_OnServerValidate handler first
 * asks IsValidatedControlEnabled whether the validated control is enabled; if it is not, the field
 * passes, otherwise one of the string checks sets args.IsValid. Every string check except
 * IsValidRT treats null, empty or whitespace-only input as valid. Most handlers and the MICR and
 * on-us checks catch exceptions and log them through DBLogger instead of rethrowing.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;
using MelsaRia.X9SQL;
using System.Web.UI.WebControls;

public static class Validation
{
    /// <summary>
    /// Matched as uppercase substrings with their trailing space, so a keyword at the very end of
    /// the input does not match, while "DEL " also matches inside text such as "MODEL A".
    /// </summary>
    private static readonly string[] SqlKeywords = new string[] { 
        "DELETE ", 
        "SELECT ", 
        "UPDATE ", 
        "DROP TABLE ", 
        "DROP DATABASE ", 
        "DROP INDEX ", 
        "TRUNCATE ", 
        "ALTER ", 
        "INSERT ", 
        "DEL "
    };

    /// <summary>
    /// Looks up ControlToValidate within the validator's Parent; a control that is not found or is
    /// not a WebControl counts as enabled, so validation is bypassed only for a found, disabled
    /// WebControl.
    /// </summary>
    public static bool IsValidatedControlEnabled(object customValidator)
    {
        bool isEnabled = true;
        try
        {
            string controlID = ((CustomValidator)customValidator).ControlToValidate;
            var control = ((CustomValidator)customValidator).Parent.FindControl(controlID) as WebControl;
            isEnabled = control == null || control.Enabled;
        }
        catch (Exception loadEx)
        {
            //this can trigger due to a Multiview layout issues and a asp.net bug trying to find controls within multiview so lets just ignore the error.
            isEnabled = true;
            new DBLogger().LogErrorMessage(loadEx, "Should not happen, but is benign");
        }
        return isEnabled;
    }

    /// <summary>
    /// Example: "select * from t" becomes "SELECT * FROM T", which contains "SELECT ", so false;
    /// "selected" contains no keyword followed by its space and passes.
    /// </summary>
    public static bool IsSqlSafe(string str)
    {
        if (string.IsNullOrWhiteSpace(str))
            return true;

        var temp = str.ToUpper();
        return !SqlKeywords.Any(k => temp.Contains(k));
    }

    /// <summary>
    /// Accepted formats follow DateTime.TryParse with the current culture, so they depend on the
    /// server's culture settings.
    /// </summary>
    public static bool IsValidDate(string str)
    {
        if (string.IsNullOrWhiteSpace(str))
            return true;

        DateTime dt;
        return DateTime.TryParse(str, out dt);
    }

    /// <summary>
    /// With positiveOnly, zero still passes: "0" is valid, "-1.5" is not; without it any parseable
    /// decimal passes.
    /// </summary>
    public static bool IsValidAmount(string str, bool positiveOnly)
    {
        if (string.IsNullOrWhiteSpace(str))
            return true;

        decimal amount;
        bool isValid = decimal.TryParse(str, out amount);
        return positiveOnly ? isValid && amount >= 0 : isValid;
    }

    /// <summary>
    /// Weights the nine digits 3, 7, 1 repeating and requires the sum to be a multiple of 10.
    /// Example: 011000015 gives 0+7+1+0+0+0+0+7+5 = 20, so valid. Null, empty or any length other
    /// than 9 is invalid here, unlike the other checks.
    /// </summary>
    public static bool IsValidRT(string rn)
    {
        bool isValid = false;
        if (rn != null && rn.Length == 9)
        {
            int sum =
                ((rn[0] - '0') * 3)
                + ((rn[1] - '0') * 7)
                + ((rn[2] - '0') * 1)
                + ((rn[3] - '0') * 3)
                + ((rn[4] - '0') * 7)
                + ((rn[5] - '0') * 1)
                + ((rn[6] - '0') * 3)
                + ((rn[7] - '0') * 7)
                + ((rn[8] - '0') * 1);
            sum = sum % 10;
            if (sum == 0)
            {
                isValid = true;
            }
        }
        return isValid;
    }

    public static bool IsValidMicr(string str)
    {
        try
        {
            if (string.IsNullOrWhiteSpace(str))
                return true;

            str = str.Trim();

            if (string.IsNullOrWhiteSpace(str))
                return true;

            var rx = new Regex("^\\d{0,}$", RegexOptions.Singleline);
            // "/" and "-" are removed before matching, so "123-45/6" passes as 123456, while inner
            // spaces or letters fail.
            return rx.IsMatch(str.Replace("/", "").Replace("-", ""));
        }
        catch (Exception ex)
        {
            var db = new DBLogger();
            db.LogErrorMessage(ex, "Unable to determine is micr is valid");
        }
        return false;
    }

    public static bool IsValidOnUs(string str)
    {
        try
        {
            if (string.IsNullOrWhiteSpace(str))
                return true;

            str = str.Trim();

            if (string.IsNullOrWhiteSpace(str))
                return true;

            // Unlike IsValidMicr, spaces are allowed besides digits, "/" and "-": "12 34/5"
            // passes.
            var rx = new Regex("^[0-9 /-]+$", RegexOptions.Singleline);
            return rx.IsMatch(str);
        }
        catch (Exception ex)
        {
            var db = new DBLogger();
            db.LogErrorMessage(ex, "Unable to determine is onus is valid");
        }
        return false;
    }

    public static string GetValidationError(this Page page)
    {
        // Returns the message of the first failed validator in Page.Validators order, or the
        // generic text when none has failed.
        var firstValidator = page.Validators.Cast<IValidator>().FirstOrDefault(v => !v.IsValid);
        if (firstValidator != null)
        {
            return firstValidator.ErrorMessage;
        }
        return "Validation error.";
    }

    /// <summary>
    /// Unlike the other handlers this one has no try/catch, so an exception reaches the page.
    /// </summary>
    public static void DateField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        if (IsValidatedControlEnabled(source))
            args.IsValid = Validation.IsValidDate(args.Value);
        else
            args.IsValid = true;
    }

    public static void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        try
        {
            if (IsValidatedControlEnabled(source))
                args.IsValid = Validation.IsSqlSafe(args.Value);
            else
                args.IsValid = true;
        }
        catch (Exception ex)
        {
            // If a check throws, the exception is logged and args.IsValid keeps the value it had
            // on entry.
            var db = new DBLogger();
            db.LogErrorMessage(ex, "Unable to validate sql safe field");
        }
    }

    public static void MicrField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        try
        {
            if (IsValidatedControlEnabled(source))
                args.IsValid = Validation.IsValidMicr(args.Value);
            else
                args.IsValid = true;
        }
        catch (Exception ex)
        {
            var db = new DBLogger();
            db.LogErrorMessage(ex, "Unable to validate micr field");
        }
    }

    public static void OnUs_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        try
        {
            if (IsValidatedControlEnabled(source))
                args.IsValid = Validation.IsValidOnUs(args.Value);
            else
                args.IsValid = true;
        }
        catch (Exception ex)
        {
            var db = new DBLogger();
            db.LogErrorMessage(ex, "Unable to validate OnUs");
        }
    }

    public static void DepositAccountNum_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        try
        {
            if (IsValidatedControlEnabled(source))
            {
                args.IsValid = Validation.IsValidMicr(args.Value);
                if(args.IsValid)
                {
                    // The 10 to 16 bound counts the raw value, including any "/" or "-" the MICR
                    // check ignored: "12345-67890" is 11 characters and passes. An empty value
                    // passes the MICR check but fails here with length 0.
                    args.IsValid = args.Value.Length >= 10 && args.Value.Length <= 16;
                }
            }
            else
                args.IsValid = true;
        }
        catch (Exception ex)
        {
            var db = new DBLogger();
            db.LogErrorMessage(ex, "Unable to validate deposit account num");
        }
    }
}
