/*
 * Holds the viewer's settings and reads and writes them as XML in the program's folder, one
 * element per writable property. GetSettings returns the instance that last ran Load, loading
 * defaults and then the file on the first call. Load and Save both go through reflection.
 * Standards are stored by abbreviation, booleans and strings as text, and the log columns as
 * Column elements with attributes. A new writable property of one of these types is therefore
 * saved and loaded with no further code.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Principal;
using System.Xml.Linq;

namespace x9View
{
    /// <summary>
    /// The viewer's settings, kept in x9View.settings.xml in the program's folder. A missing file
    /// or setting gives the default. Load makes an instance the one GetSettings returns.
    /// </summary>
    public class ApplicationSettings
    {
        /// <summary>
        /// The instance that Load last ran on, shared by every caller of GetSettings.
        /// </summary>
        private static ApplicationSettings s_current;

        public static string SettingsFile
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "x9View.settings.xml"); }
        }

        public Standard Default937 { get; set; }
        public Standard Default180 { get; set; }
        public Standard DefaultUCD { get; set; }
        public Standard DefaultCRD { get; set; }
        public string Record61Type { get; set; }
        public string OpenAs { get; set; }
        public string WorkingDirectory { get; set; }
        public string DebugLog { get; set; }
        public bool IsAuditLogEnabled { get; set; }
        public bool IsDebugLogEnabled { get; set; }
        public bool IsEventLogEnabled { get; set; }
        public bool IsAnalysisEnabled { get; set; }
        public bool UseAbsoluteIndices { get; set; }
        public bool ShowWarnings { get; set; }
        public bool UpdateTotals { get; set; }
        public bool UpdateFields { get; set; }
        public LogColumn[] LogColumns { get; set; }

        /// <summary>
        /// These are the defaults; Load replaces one only where the file has an element for it.
        /// </summary>
        public ApplicationSettings()
        {
            Default937 = Standard.Find("937");
            Default180 = Standard.Find("180");
            DefaultUCD = Standard.Find("ucd");
            DefaultCRD = Standard.Find("cdn");
            Record61Type = "Credit";
            OpenAs = "Auto";
            WorkingDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "work");
            // DebugLog is derived from the default WorkingDirectory. Loading another
            // WorkingDirectory does not move it unless DebugLog is stored as well.
            DebugLog = Path.Combine(WorkingDirectory, "debug.log");
            IsAnalysisEnabled = true;
            ShowWarnings = true;
            UpdateTotals = true;
            UpdateFields = true;
            LogColumns = LogColumn.Defaults();
        }

        public static ApplicationSettings GetSettings()
        {
            // Load stores the new instance in s_current itself, so the reference need not be kept
            // here.
            if (s_current == null) new ApplicationSettings().Load();
            return s_current;
        }

        public static bool IsAdmin()
        {
            try
            {
                // Any failure to read the Windows identity counts as not an administrator.
                return new WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator);
            }
            catch (Exception)
            {
                return false;
            }
        }

        public void Load()
        {
            // The instance becomes current before the file is read, so with no file GetSettings
            // returns the defaults. If reading throws, this instance stays current with only part
            // of the file applied.
            s_current = this;
            if (!File.Exists(SettingsFile)) return;
            XElement root = XDocument.Load(SettingsFile).Root;
            // A property with no matching element keeps its current value.
            foreach (var p in GetType().GetProperties().Where(p => p.CanWrite))
            {
                XElement e = root.Element(p.Name);
                if (e == null) continue;
                // An abbreviation that Standard.Find does not resolve keeps the current standard.
                if (p.PropertyType == typeof(Standard)) p.SetValue(this, Standard.Find(e.Value) ?? p.GetValue(this));
                else if (p.PropertyType == typeof(bool)) p.SetValue(this, (bool)e);
                else if (p.PropertyType == typeof(string)) p.SetValue(this, e.Value);
                else if (p.PropertyType == typeof(LogColumn[]))
                {
                    // Each attribute must be present: the int and bool casts throw on a missing
                    // attribute, while the string casts give null.
                    LogColumns = e.Elements("Column").Select(c => new LogColumn
                    {
                        Guid = (string)c.Attribute("Guid"), Title = (string)c.Attribute("Title"), DisplayIndex = (int)c.Attribute("DisplayIndex"),
                        Visible = (bool)c.Attribute("Visible"), Width = (int)c.Attribute("Width"), SortIndex = (int)c.Attribute("SortIndex"), SortOrder = (string)c.Attribute("SortOrder")
                    }).ToArray();
                }
            }
        }

        /// <summary>
        /// Writes every writable property that is not null. A null Standard or column array is left
        /// out, and Load then keeps the default for it.
        /// </summary>
        public void Save()
        {
            var root = new XElement("ApplicationSettings");
            foreach (var p in GetType().GetProperties().Where(p => p.CanWrite))
            {
                object v = p.GetValue(this);
                // A Standard is stored by its Abbreviation, which Load passes back to
                // Standard.Find.
                if (v is Standard) root.Add(new XElement(p.Name, ((Standard)v).Abbreviation));
                else if (v is LogColumn[])
                    root.Add(new XElement(p.Name, ((LogColumn[])v).Select(c => new XElement("Column", new XAttribute("Guid", c.Guid), new XAttribute("Title", c.Title),
                        new XAttribute("DisplayIndex", c.DisplayIndex), new XAttribute("Visible", c.Visible), new XAttribute("Width", c.Width),
                        new XAttribute("SortIndex", c.SortIndex), new XAttribute("SortOrder", c.SortOrder)))));
                else if (v != null) root.Add(new XElement(p.Name, v));
            }
            // The whole file is replaced, so elements for properties that are now null are gone.
            new XDocument(root).Save(SettingsFile);
        }
    }
}
