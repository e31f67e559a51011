/*
 * A static hub for the viewer: it holds the global settings and the file and licence events. The
 * main form raises these events through the On methods, always with a null sender.
 * FormatForDisplay turns x9 field values and plain values into display text, choosing currency
 * labels and date patterns by the file's Canadian flag.
 */
using System;
using System.Globalization;
using System.Threading;
using x9View.Fields;

namespace x9View
{
    public delegate void FileOpenEventHandler(object sender, FileOpenEventArgs e);

    public class FileOpenEventArgs : EventArgs
    {
        /// <summary>
        /// The image file that was just opened, for FileOpen handlers.
        /// </summary>
        public ImageFile ImageFile { get; private set; }

        public FileOpenEventArgs(ImageFile file)
        {
            ImageFile = file;
        }
    }

    /// <summary>
    /// The viewer application: its settings and the events its panels (the Auditor) listen to; the
    /// main form raises them through the On... methods.
    /// </summary>
    public static class X9View
    {
        public static ApplicationSettings GlobalSettings { get; set; }

        public static event EventHandler ApplicationStart;
        public static event EventHandler LicenseError;
        public static event FileOpenEventHandler FileOpen;
        public static event EventHandler FileBeginSave;
        public static event EventHandler FileSaveComplete;
        public static event EventHandler FileSaveAsComplete;
        public static event EventHandler FileSaveFailed;
        public static event EventHandler FileClose;

        /// <summary>
        /// Each On method does nothing when the event has no handlers.
        /// </summary>
        public static void OnApplicationStart() { if (ApplicationStart != null) ApplicationStart(null, EventArgs.Empty); }
        public static void OnLicenseError() { if (LicenseError != null) LicenseError(null, EventArgs.Empty); }
        public static void OnFileOpen(ImageFile file) { if (FileOpen != null) FileOpen(null, new FileOpenEventArgs(file)); }
        public static void OnFileBeginSave() { if (FileBeginSave != null) FileBeginSave(null, EventArgs.Empty); }
        public static void OnFileSaveComplete() { if (FileSaveComplete != null) FileSaveComplete(null, EventArgs.Empty); }
        public static void OnFileSaveAsComplete() { if (FileSaveAsComplete != null) FileSaveAsComplete(null, EventArgs.Empty); }
        public static void OnFileSaveFailed() { if (FileSaveFailed != null) FileSaveFailed(null, EventArgs.Empty); }
        public static void OnFileClose() { if (FileClose != null) FileClose(null, EventArgs.Empty); }

        /// <summary>
        /// Display text of a field value: amounts with USD or CDN, dates in the short pattern (en-CA
        /// for Canadian files), times as HH:mm; an empty date shows blank.
        /// </summary>
        public static string FormatForDisplay(object obj, bool isCanadian)
        {
            // The amount is formatted as currency in the current culture, then tagged. For
            // example, 12.5 under en-US gives "$12.50 USD".
            if (obj is x9Amount)
                return ((decimal)(x9Amount)obj).ToString("C", CultureInfo.CurrentCulture) + " " + (isCanadian ? "CDN" : "USD");
            // An x9Date is converted to DateTime so it goes through the same date branch.
            if (obj is x9Date) obj = (DateTime)(x9Date)obj;
            if (obj is DateTime)
            {
                DateTime date = (DateTime)obj;
                // DateTime.MinValue stands for an empty date.
                if (date == DateTime.MinValue) return "";
                // Only the pattern comes from en-CA. The formatting itself still runs under the
                // current culture.
                return isCanadian ? date.ToString(new CultureInfo("en-CA").DateTimeFormat.ShortDatePattern) : date.ToShortDateString();
            }
            // The time is shown on a 24-hour clock, for example 14:05.
            if (obj is x9Time) return ((DateTime)(x9Time)obj).ToString("HH:mm");
            if (obj is long || obj is int || obj is string || obj is char) return obj.ToString();
            // Null and any other type give an empty string.
            return "";
        }
    }
}
