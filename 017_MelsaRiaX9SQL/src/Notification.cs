/*
 * Static e-mail sender for job outcomes: every public method builds a topic and a body and ends in
 * the private Send, which builds the message and SMTP client for that one call. Error overloads
 * fold exceptions, item identifiers and file names into the text and funnel into Error(topic,
 * message, details, adminOnly); success overloads funnel into Success(topic, message, details,
 * adminAlso) the same way. The SMTP properties are process-wide static state that Send reads on
 * every call, so the host must set them before the first notice.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Mail;
using System.Text;

namespace MelsaRia.X9SQL
{
    /// <summary>
    /// E-mail notices of the jobs' outcomes through the SMTP settings the host sets (Host, Port,
    /// ...). Successes go to NotifyTo, errors to ErrorTo and ErrorAdminTo (admin-only errors to
    /// ErrorAdminTo alone). A missing host or recipient sends nothing; a send failure is logged.
    /// </summary>
    public static class Notification
    {
        public static string Host { get; set; }
        public static int Port { get; set; } = 25;
        public static bool UseSSL { get; set; }
        public static string Username { get; set; }
        public static string Password { get; set; }
        public static string From { get; set; }
        /// <summary>
        /// Recipient lists may hold several addresses separated by commas or semicolons; Send
        /// splits on both, drops blanks from doubled or trailing separators and trims each address.
        /// </summary>
        public static string NotifyTo { get; set; }
        public static string ErrorTo { get; set; }
        public static string ErrorAdminTo { get; set; }

        public static string LineFeed { get { return Environment.NewLine; } }

        #region Errors
        public static void Error(string topic, string message) { Error(topic, message, null, false); }
        public static void Error(string topic, string message, string details, bool adminOnly = false)
        {
            // With adminOnly the list is ErrorAdminTo alone, so an empty ErrorAdminTo sends
            // nothing even when ErrorTo is set; otherwise Join merges them, e.g. "a" and "b" give
            // "a,b".
            Send(adminOnly ? ErrorAdminTo : Join(ErrorTo, ErrorAdminTo), "Error: " + topic, Body(message, details));
        }
        public static void Error(Exception ex) { Error(ex, ex.GetType().Name, null, false); }
        public static void Error(Exception ex, string topic, string message, bool adminOnly = false)
        {
            // The exception text from DBLogger.ExceptionMsg becomes the details, placed after a
            // blank line below the message.
            Error(topic, message, DBLogger.ExceptionMsg(ex), adminOnly);
        }
        public static void Error(ItemIdentifier iid, string topic, string message, bool adminOnly = false)
        {
            // The item identifier becomes the first paragraph, so the body reads "Item <iid>", a
            // blank line, then the message.
            Error(topic, Body("Item " + iid, message), null, adminOnly);
        }
        public static void Error(Exception ex, ItemIdentifier iid, string topic, string message, bool adminOnly, bool includeStackTrace)
        {
            // includeStackTrace picks ex.ToString(), which carries the exception type, message and
            // stack trace, over the shorter DBLogger text.
            Error(topic, Body("Item " + iid, message), includeStackTrace ? ex.ToString() : DBLogger.ExceptionMsg(ex), adminOnly);
        }
        public static void ErrorAdminOnly(string topic, string message) { Error(topic, message, null, true); }
        public static void ErrorAdminOnly(Exception ex, string topic, string message) { Error(ex, topic, message, true); }
        public static void Errors(string topic, string message, string details, string attachmentFile)
        {
            // Always goes to both error lists; the file is attached only when a path is given and
            // the file exists at send time.
            Send(Join(ErrorTo, ErrorAdminTo), "Error: " + topic, Body(message, details), attachmentFile);
        }
        public static void LoadError(string fileName, string message) { Error("ICL File Load", Body("File: " + fileName, message)); }
        public static void VendorLoadError(string vendorID, string fileName, string message) { Error("ICL File Load, Vendor " + vendorID, Body("File: " + fileName, message)); }
        public static void ReturnCreateError(string fileName, Exception ex) { Error(ex, "Return ICL File", "Error creating " + fileName); }
        public static void SubmitError(string fileName, string message) { Error("Forward ICL File", Body("Error submitting " + fileName, message)); }
        public static void PostingNoteError(ItemIdentifier iid, string note) { Error(iid, "Posting Note", "Unable to post note: " + note); }
        #endregion

        #region Successes
        public static void Success(string topic, string message) { Success(topic, message, null, false); }
        public static void Success(string topic, string message, string details, bool adminAlso = false)
        {
            // adminAlso adds ErrorAdminTo to NotifyTo through Join; successes carry no "Error: "
            // subject prefix.
            Send(adminAlso ? Join(NotifyTo, ErrorAdminTo) : NotifyTo, topic, Body(message, details));
        }
        public static void Success(long? fileID, string topic, string message) { Success(topic, Body("File ID " + fileID, message)); }
        public static void SuccessFile(long? fileID, string topic, string message) { Success(fileID, topic, message); }
        public static void ReturnCreated(long? fileID, string vendorID)
        {
            // With no vendor the message is null, so Body drops it and the body is just the "File
            // ID" line.
            Success(fileID, "Return ICL File Created", string.IsNullOrEmpty(vendorID) ? null : "Vendor " + vendorID);
        }
        public static void ReturnLoaded(long? fileID, long items, long duplicates) { Success(fileID, "Return ICL File Loaded", $"Items:{items} Duplicates:{duplicates}"); }
        public static void ForwardLoaded(long? fileID, long items, long duplicates) { Success(fileID, "Forward ICL File Loaded", $"Items:{items} Duplicates:{duplicates}"); }
        public static void ForwardSubmitted(long? fileID) { Success(fileID, "Forward ICL File Submitted", null); }
        public static void ItemRouted(ItemIdentifier iid) { Success("Item Routed", "Item " + iid); }
        public static void ReturnsRouted(long? fileID) { Success(fileID, "Return Items Routed", null); }
        public static void NotifiySavingsAndChecking(string topic, string message) { Success(topic, message); }

        /// <summary>
        /// Sends the per-category counts of old unclosed items, when there are any.
        /// </summary>
        public static void NotifiyIfOldItemsInQueue()
        {
            // The database query runs outside Send's try block, so a failure here reaches the
            // caller instead of being logged.
            var counts = DbItem.GetOldUnclosedAccounts(DbCommon.GetOptions(X9Settings.ConnectionString));
            var sb = new StringBuilder();
            foreach (var c in counts)
            {
                // Categories with a zero count are left out, and nothing is sent unless at least
                // one category had items.
                if (c.ItemCount > 0)
                    sb.AppendFormat("{0}: {1}{2}", X9Settings.GetItemCategoryFullName(c.ItemCategoryID), c.ItemCount, LineFeed);
            }
            if (sb.Length > 0)
                Send(NotifyTo, "Old Items In Queue", sb.ToString());
        }
        #endregion

        private static string Body(string message, string details)
        {
            // Null or empty details give the message alone; otherwise a blank line separates the
            // two parts.
            return string.IsNullOrEmpty(details) ? message : message + LineFeed + LineFeed + details;
        }

        private static string Join(string a, string b)
        {
            // Returns whichever side is non-empty, the comma-joined pair when both are, and the
            // second argument (possibly null) when both are empty.
            return string.IsNullOrEmpty(a) ? b : string.IsNullOrEmpty(b) ? a : a + "," + b;
        }

        private static void Send(string to, string subject, string body, string attachmentFile = null)
        {
            // Without a host, sender or recipients the call returns quietly before any SMTP work.
            if (string.IsNullOrEmpty(Host) || string.IsNullOrEmpty(From) || string.IsNullOrEmpty(to))
                return;
            try
            {
                using (var msg = new MailMessage())
                using (var client = new SmtpClient(Host, Port))
                {
                    msg.From = new MailAddress(From);
                    foreach (var addr in to.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries))
                        msg.To.Add(addr.Trim());
                    // When SystemShortName is set it goes in front of the subject with a space,
                    // e.g. "<name> Error: <topic>".
                    msg.Subject = string.IsNullOrEmpty(X9Settings.SystemShortName) ? subject : X9Settings.SystemShortName + " " + subject;
                    msg.Body = body ?? "";
                    if (!string.IsNullOrEmpty(attachmentFile) && System.IO.File.Exists(attachmentFile))
                        msg.Attachments.Add(new Attachment(attachmentFile));
                    client.EnableSsl = UseSSL;
                    if (!string.IsNullOrEmpty(Username))
                        client.Credentials = new NetworkCredential(Username, Password);
                    client.Send(msg);
                }
            }
            catch (Exception ex)
            {
                // Any failure to build or send the message, including a malformed address, is
                // logged and swallowed, so Send does not throw to its callers.
                new DBLogger("Notification").LogErrorMessage(ex, "Unable to send e-mail " + subject);
            }
        }
    }
}
