/*
 * Server-side checks for web form fields. Plain string tests cover dates, amounts, MICR and on-us
 * numbers and SQL keywords, and CustomValidator event handlers apply them. Each handler first
 * calls IsValidatedControlEnabled and passes any field whose control is disabled. Blank input
 * passes every test, and exceptions in the handlers are logged instead of failing the page.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Web.UI;
using System.Web.UI.WebControls;
using MelsaRia.X9SQL;

public static class Validation
{
    private static readonly string[] SqlKeywords = new[]
    {
        "DELETE ", // the space is important to differentiate delete from deleted
        "SELECT ", 
        "UPDATE ", 
        "DROP TABLE ", 
        "DROP DATABASE ", 
        "DROP INDEX ", 
        "TRUNCATE ", 
        "ALTER ",
        "INSERT ",
        "DEL ",
    };

    /// <summary>
    /// Finds the control that the validator checks. A missing control counts as enabled, and so
    /// does any exception, such as a source that is not a CustomValidator, so validation still
    /// runs.
    /// </summary>
    public static bool IsValidatedControlEnabled(object customValidator)
    {
        try
        {
            string controlToValidate = ((CustomValidator)customValidator).ControlToValidate;
            var ctrlToValidate = ((CustomValidator)customValidator).Parent.FindControl(controlToValidate) as WebControl;
            return ctrlToValidate == null || ctrlToValidate.Enabled;

        }
        catch(Exception ex)
        {
            var log = new DBLogger();
            log.LogErrorMessage(ex, "Should not happen, but is benign");
        }
        return true;
    }
    public static bool IsSqlSafe(string str)
    {
        if (string.IsNullOrWhiteSpace(str)) return true;
        str = str.ToUpper();
        // Example: "Deleted rows" becomes "DELETED ROWS" and passes, while "select name" becomes
        // "SELECT NAME", contains "SELECT " and fails.
        return !SqlKeywords.Any(k => str.Contains(k));
    }

    public static bool IsValidDate(string str)
    {
        // Blank dates are accepted; only non-empty text has to parse.
        if (string.IsNullOrWhiteSpace(str)) return true;
        DateTime date;
        return DateTime.TryParse(str, out date);
    }

    public static bool IsValidAmount(string str, bool positiveOnly)
    {
        if (string.IsNullOrWhiteSpace(str)) return true;
        decimal amount;
        var isValid = decimal.TryParse(str, out amount);
        // Returns the parse result directly unless positiveOnly is set. Even then zero is
        // accepted: "0" passes and "-5" fails.
        if (!isValid || !positiveOnly) return isValid;

        return amount >= 0;
    }

    public static bool IsValidMicr(string str)
    {
        try
        {
            if (string.IsNullOrWhiteSpace(str)) return true;   
            str = str.Trim();
            if (string.IsNullOrWhiteSpace(str)) return true;

            Regex reMicr = new Regex("^\\d{0,}$", RegexOptions.Singleline);

            // Slashes and hyphens are removed before matching, so "123-45/6" becomes "123456" and
            // passes; any other character, including an inner space, fails.
            str = str.Replace("/", "").Replace("-", "");
            return (reMicr.IsMatch(str));
        }
        catch(Exception ex)
        {
             var log = new DBLogger();
            log.LogErrorMessage(ex, "Unable to determine is micr is valid");
        }

        // Reached only after an exception was logged, and that case counts as invalid.
        return false;
    }

    public static bool IsValidOnUs(string str)
    {
        try 
        { 
            if (string.IsNullOrWhiteSpace(str)) return true;
            str = str.Trim();
            if (string.IsNullOrWhiteSpace(str)) return true;

            // Unlike IsValidMicr, spaces are allowed and separators are kept, so "12 34-5" passes
            // as it is.
            Regex reMicr = new Regex(@"^[0-9 /-]+$",
                              RegexOptions.Singleline);

            return (reMicr.IsMatch(str));
        }
        catch(Exception ex)
        {
            var log = new DBLogger();
            log.LogErrorMessage(ex, "Unable to determine is onus is valid");
        }

        return false;
    }

    public static string GetValidationError(this Page page)
    {
        // Reports the message of the first failing validator in collection order, or a generic
        // text if none failed.
        var invalid = page.Validators.Cast<IValidator>().FirstOrDefault(v => !v.IsValid);
        if (invalid != null) return invalid.ErrorMessage;
        return "Validation error.";
    }


    public static void DateField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        // No try block is needed for the enabled check, which logs its own errors.
        if (IsValidatedControlEnabled(source))
        {
            args.IsValid = IsValidDate(args.Value);
        }
        else
        {
            args.IsValid = true;
        }

    }

    public static void SqlSafeField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        try
        {
            if (IsValidatedControlEnabled(source))
            {
                args.IsValid = IsSqlSafe(args.Value);
            }
            else
            {
                args.IsValid = true;
            }
        }
        catch(Exception ex)
        {
            // Only logs the error; args.IsValid keeps whatever value it had before the failure.
            var log = new DBLogger();
            log.LogErrorMessage(ex, "Unable to validate sql safe field");
        }

    }

    public static void MicrField_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        try
        {
            if (IsValidatedControlEnabled(source))
            {
                args.IsValid = IsValidMicr(args.Value);
            }
            else
            {
                args.IsValid = true;
            }
        }
        catch(Exception ex)
        {
           
            var log = new DBLogger();
            log.LogErrorMessage(ex, "Unable to validate micr field");
        }

    }

    public static void OnUs_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        try
        {
            if (IsValidatedControlEnabled(source))
            {
                args.IsValid = IsValidOnUs(args.Value);
            }
            else
            {
                args.IsValid = true;
            }
        }
        catch(Exception ex)
        {
            var log = new DBLogger();
            log.LogErrorMessage(ex, "Unable to validate OnUs");
        }

    }

    public static void DepositAccountNum_OnServerValidate(object source, ServerValidateEventArgs args)
    {
        try
        {
            if (IsValidatedControlEnabled(source))
            {
                args.IsValid = IsValidMicr(args.Value);
                if (args.IsValid)
                {
                    // The limit of 10 to 16 characters applies to the raw value, so slashes and
                    // hyphens count toward it: "12345-6789" has 10 characters and passes.
                    args.IsValid = args.Value.Length >= 10 && args.Value.Length <= 16;
                }

            }
            else
            {
                args.IsValid = true;
            }
        }
        catch(Exception ex)
        {
            var log = new DBLogger();
            log.LogErrorMessage(ex, "Unable to validate deposit account num");
        }
    }
}
