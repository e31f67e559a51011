/*
 * Gathers helpers for ASP.NET pages: reading request fields with defaults, writing appSettings,
 * redirecting back with a query suffix, and building Table controls from a DataTable. It also
 * holds role checks, regex format checks and small formatting routines. Instance methods depend on
 * the current HTTP context or page, while the static ones near the end mostly format or convert
 * values. SaveSetting and ExitThisPage report failure through the shared ErrorMessage field.
 * RenderTable reuses the TR and TC fields as scratch objects across its loops.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text.RegularExpressions;

namespace UtilityWeb
{
    public class Functions : Page
    { 
        /// <summary>
        /// Set only on failure by SaveSetting and ExitThisPage and never reset, so it may still
        /// hold an older message.
        /// </summary>
        public string ErrorMessage;

        /// <summary>
        /// Scratch row and cell reused by RenderTable; AddTextRowToTable declares locals of the
        /// same names instead.
        /// </summary>
        TableRow TR;

        TableCell TC;

        public bool SaveSetting(string Key, string Value)
        { 
            // Opens the web.config at the application root; a failure here is outside the try and
            // propagates to the caller.
            System.Configuration.Configuration webConfig = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration("~");
            System.Configuration.KeyValueConfigurationElement customSetting = webConfig.AppSettings.Settings[Key];
            // A missing key is added and an existing key is overwritten.
            if (customSetting == null)
            {
                customSetting = new System.Configuration.KeyValueConfigurationElement(Key, Value);
                webConfig.AppSettings.Settings.Add(customSetting);
            }
            else
                customSetting.Value = Value;
            try
            {
                // Minimal mode writes only the changed settings; only ConfigurationErrorsException
                // is turned into a false result.
                webConfig.Save(System.Configuration.ConfigurationSaveMode.Minimal);
                return true;
            }
            catch (System.Configuration.ConfigurationErrorsException e)
            {
                ErrorMessage = e.Message;
                return false;
            }
        }

        public int GetNumericField(string FieldName)
        {
            int retval = 0;

            try
            {
                // The request indexer looks through query string, form, cookies and server
                // variables; a missing field (null), non-numeric text or an out-of-range number
                // all leave retval at 0.
                retval = int.Parse(HttpContext.Current.Request[FieldName]);
            }
            catch { }

            if (retval.ToString() == null)
            {
                return 0;
            }

            return retval;
        }


        public string GetStringField(string FieldName)
        {
            string retval = "";

            try
            {
                // Missing fields come back null and are turned into an empty string below.
                retval = HttpContext.Current.Request[FieldName];
            }
            catch { }

            if (retval == null)
            {
                return "";
            }

            return retval;
        }

        public bool ExitThisPage(string CallingURL, string Suffix)
        {
            // An empty CallingURL skips the redirect; the method returns false either way.
            if (CallingURL.Length > 0)
            {
                int IndexPos;
                string SFX;

                // Drops any existing query string from the caller's URL, so only the parameters in
                // Suffix survive; a '?' at position 0 is left in place.
                IndexPos = CallingURL.IndexOf("?");
                if (IndexPos > 0)
                {
                    CallingURL = CallingURL.Substring(0, IndexPos);
                }


                IndexPos = Suffix.IndexOf("?");
                // Adds a '?' only when Suffix has none. Example: CallingURL "list.aspx?id=3" with
                // Suffix "msg=ok" redirects to "list.aspx?msg=ok", and Suffix "?msg=ok" gives the
                // same URL.
                SFX = IndexPos == -1 ? "?" : "";

                try
                {
                    System.Web.HttpContext.Current.Response.Redirect(CallingURL + SFX + Suffix);
                }
                catch
                {
                    ErrorMessage = "Unable to redirect from this page";
                }
            }
            return false;
        }

        public void RenderTable(DataTable data, Table tbl)
        {
            // Rows are appended to whatever tbl already holds; nothing is cleared first.
            TR = new TableRow();

            int RowCount = data.Rows.Count;

            //Create the headings
            for (int i = 0; i < data.Columns.Count; i++)
            {
                TC = new TableCell();

                // Column names go in as raw text, while the data cells below are HTML-encoded.
                TC.Text = data.Columns[i].ColumnName;

                TR.Cells.Add(TC);
            }

            tbl.Rows.Add(TR);

            //Loop through the rows
            for (int j = 0; j < RowCount; j++)
            {

                TR = new TableRow();

                for (int k = 0; k < data.Columns.Count; k++)
                {
                    TC = new TableCell();

                    // DBNull.ToString gives an empty string, so database nulls show as blank
                    // cells.
                    TC.Text = HttpUtility.HtmlEncode(data.Rows[j][k].ToString());

                    TR.Cells.Add(TC);
                }
                tbl.Rows.Add(TR);

            }

            // Shown even when the DataTable has no rows, because the header row is always added.
            tbl.Visible = true;
        }

        public void AddTextRowToTable(Table t, int colspan, string txt)
        {
            TableRow TR = new TableRow();
            TableCell TC = new TableCell();

            // A single bold cell spans colspan columns, and the table is made visible as in
            // RenderTable.
            TC.ColumnSpan = colspan;
            TC.Font.Bold = true;
            TC.Text = txt;
            TR.Cells.Add(TC);
            t.Rows.Add(TR);
            t.Visible = true;
        }


        /// <summary>
        /// Returns TRUE if a user is logged in and holds the access right (one of the user's roles)
        /// </summary>
        /// <param name="AccessRight"></param>
        /// <returns></returns>
        public bool UserCan(string AccessRight)
        {
            int CurrentID = 0;
            try
            {
                // The identity name is expected to be a numeric user ID; an anonymous user or a
                // non-numeric name leaves CurrentID at 0 and denies access.
                CurrentID = int.Parse(this.Page.User.Identity.Name);
            }
            catch
            {
                
            }

            if (CurrentID == 0)
            {
                return false;
            }

            return this.Page.User.IsInRole(AccessRight);

        }

        public static bool UserCan(int LoggedInUserID, string AccessRight)
        {
            // Relies on the caller to pass the logged-in ID; 0 means nobody and yields false
            // without asking for roles.
            return LoggedInUserID != 0 && HttpContext.Current.User.IsInRole(AccessRight);
        }

        public void AddConfirmToWebControl(WebControl WC, string Message)
        {
            // When the user cancels the dialog the handler returns false, which stops the click
            // and any postback it would start. Message is inserted as-is between single quotes.
            WC.Attributes.Add("onclick", "if(confirm('" + Message + "')){}else{return false}");
        }

        #region Data Validation

        public bool ValidEmailAddress(string EmailAddress)
        {
            // Regex.IsMatch throws ArgumentNullException on null input, as do the other validators
            // here.
            return Regex.IsMatch(EmailAddress, @"^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$");
        }

        public bool ValidUSZIPCode(string ZIP)
        {
            // Accepts forms such as 12345, 12345-6789 and 123456789.
            return Regex.IsMatch(ZIP, @"^\d{5}(-?\d{4})?$");
        }

        public bool ValidCanadianPostalCode(string postal)
        {
            // Accepts codes like K1A 0B1 or K1A0B1 in either letter case, with at most one space
            // between the halves.
            return Regex.IsMatch(postal, @"^[A-Za-z]{1}[\d]{1}[A-Za-z]{1}?\s?[\d]{1}[A-Za-z]{1}[\d]{1}$");
        }

        public bool ValidUSPhoneNumber(string Phone)
        {
            // Allows an optional leading 1, an area code with or without parentheses, and spaces
            // or hyphens between groups, e.g. 1 (555) 123-4567.
            return Regex.IsMatch(Phone, @"^1?\s*-?\s*(\d{3}|\(\s*\d{3}\s*\))\s*-?\s*\d{3}\s*-?\s*\d{4}$");
        }

        public bool ValidDateFormat(string Date)
        {
            // Checks shape only: one or two digits, one or two digits and a four-digit year with
            // '/' or '-', so 99/99/2024 passes and the two separators may differ.
            return Regex.IsMatch(Date, @"^\d{1,2}(/|-)\d{1,2}(/|-)\d{4}$");
        }

        public bool ValidDateTimeFormat(string DateTime)
        {
            // The value must be wrapped in '#' marks, e.g. #12/31/2024#; IgnorePatternWhitespace
            // makes the layout and (?# ) remarks ignored. The pattern has no anchors, so a match
            // anywhere in the string counts.
            string RegEx =
                @"(?'DateLiteral'     (?# Per the VB Spec : DateLiteral ::= '#' [ Whitespace+ ] DateOrTime [ Whitespace+ ] '#' )
					\#\s*
					(?'DateOrTime'  (?# DateOrTime ::= DateValue Whitespace+ TimeValue | DateValue | TimeValue )
						(?'DateValue'
							(?# DateValue ::= Whitespace+ TimeValue | DateValue | TimeValue )
							(
								(?# DateValue ::= MonthValue / DayValue / YearValue | MonthValue - DayValue - YearValue )
                                    
									(?'Month'(0?[1-9])|1[0-2])      (?# Month 01 - 12 )
									(?'Sep'[-/])                    (?# Date separator '-' or '/' )
									(?'Day'0?[1-9]|[12]\d|3[01])    (?# Day 01 - 31 )
									\k'Sep'                         (?# whatever date separator was previously matched )
									(?'Year'\d{1,4})
								\s+
								(?# TimeValue ::= HourValue : MinuteValue [ : SecondValue ] [ WhiteSpace+ ] [ AMPM ] )
									(?'HourValue'(0?[1-9])|1[0-9]|2[0-4])    (?# Hour 01 - 24 )
									[:]
									(?'MinuteValue'0?[1-9]|[1-5]\d|60)       (?# Minute 01 - 60 )
									[:]
									(?'SecondValue':0?[1-9]|[1-5]\d|60)?     (?# Optional Minute :01 - :60 )
									\s*
									(?'AMPM'[AP]M)?
							)    
							|
							(     
								(?# DateValue ::= MonthValue / DayValue / YearValue | MonthValue - DayValue - YearValue )
								(?'Month'(0?[1-9])|1[0-2])      (?# Month 01 - 12 )
								(?'Sep'[-/])                    (?# Date separator '-' or '/' )
								(?'Day'0?[1-9]|[12]\d|3[01])    (?# Month 01 - 31 )
								\k'Sep'                         (?# whatever date separator was previously matched )
								(?'Year'\d{4})
							)     
							|
							(
								(?# TimeValue ::= HourValue : MinuteValue [ : SecondValue ] [ WhiteSpace+ ] [ AMPM ] )

									(?'HourValue'(0?[1-9])|1[0-9]|2[0-4])    (?# Hour 01 - 24 )
									[:]
									(?'MinuteValue'0?[1-9]|[1-5]\d|60)       (?# Minute 01 - 60 )
									[:]
									(?'SecondValue':0?[1-9]|[1-5]\d|60)?     (?# Optional Minute :01 - :60 )
									\s*
									(?'AMPM'[AP]M)?
							)     
					)
					)
					\s*\#
				)
				";

            // @RegEx is the variable RegEx written with a verbatim identifier prefix.
            return Regex.IsMatch(DateTime, @RegEx, RegexOptions.IgnorePatternWhitespace);

        }

        #endregion

        #region Security

        public int CheckLogin()
        {
            return 0;

        }

        #endregion

        #region Misc

        public static string TruncateNote(string note, int trunc)
        {
            // Null or empty notes are returned unchanged.
            if (String.IsNullOrEmpty(note))
            {
                return note;
            }
            if (note.Length <= trunc)
            {
                return note;
            }
            // Example: "Hello world" with trunc 5 gives "Hello . . ."; a negative trunc throws in
            // Substring.
            return note.Substring(0, trunc) + " . . .";
        }

        public static string GetPersistentValue(int LoggedInUserID, string Key)
        {
            return "";
        }

        public static void SetPersistentValue(int LoggedInUserID, string Key, string Value)
        {
            
        }



        #endregion


        #region STATIC UTILITY FUNCTIONS

        public static string FormatPhone(string sPhone)
        {
            string retval = "";
            // Strips spaces, parentheses, hyphens and 'x', so only the digit count decides the
            // layout; a null input throws.
            retval = sPhone.Trim().Replace(" ", "");
            retval = retval.Replace("(", "");
            retval = retval.Replace(")", "");
            retval = retval.Replace("-", "");
            retval = retval.Replace("x", "");

            // Lengths other than 7, 10 or 14 come back stripped but unformatted.
            if (retval.Length == 7)
            {
                retval = retval.Substring(0, 3) + "-" + retval.Substring(3, 4);

            }
            else if (retval.Length == 10)
            {
                // Example: "555 123 4567" strips to "5551234567" and becomes "(555) 123-4567".
                retval = "(" + retval.Substring(0, 3) + ") " + retval.Substring(3, 3) + "-" + retval.Substring(6, 4);

            }
            else if (retval.Length == 14)
            {
                // Example: "(555) 123-4567 x1234" strips to 14 digits and is rebuilt as the same
                // text.
                retval = "(" + retval.Substring(0, 3) + ") " + retval.Substring(3, 3) + "-" + retval.Substring(6, 4) + " x" + retval.Substring(10, 4);

            }

            return retval;

        }

        public static string GetDateText(DateTime? DT)
        {
            string retval = "";

            // Null and DateTime.MinValue both render as an empty string; the format follows the
            // current culture.
            if (DT.HasValue == true && DT.Value != DateTime.MinValue)
            {
                retval = DT.Value.ToShortDateString();
            }
            return retval;
        }

        public static DateTime? GetDateFromText(string dateString)
        {

            DateTime? dtVariable = null;
            DateTime tempDate;
            // Parses with the current culture; null or unparseable text gives null.
            if (DateTime.TryParse(dateString, out tempDate))
            {
                dtVariable = tempDate;
            };

            return  dtVariable;
        }

        public static int GenMultiple( int? value, int multiple)
        {
            int offset;
            // Rounds value up to the next multiple. Example: 7 and 5 give quotient 1 with
            // remainder 2, so 2*5 = 10; 10 stays 10, and null counts as 0. A negative value leaves
            // a negative remainder and rounds toward zero (-7 gives -5); multiple 0 throws
            // DivideByZeroException.
            var quotient = Math.DivRem(value.GetValueOrDefault(), multiple, out offset);
            if (offset > 0) { quotient = quotient + 1; }
            return quotient * multiple;
        }

        #endregion
    }
}
