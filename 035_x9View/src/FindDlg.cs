/*
 * Find and replace support for the viewer. FindOptions saves the preferences and the two text
 * histories to an XML file in the program folder and reads them back. FindDlg is a top-most,
 * modeless form. Its buttons raise Execute with a FindOp, and the host then reads the text and
 * options back through the dialog's properties. Choosing a record raises RecordTypeChanged so the
 * host can supply that record's field names. The close button and the window's close box raise
 * DialogClosed instead of disposing the form.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;

namespace x9View
{
    /// <summary>
    /// Of these operations, the dialog's own buttons raise only Find, Replace and ReplaceAll.
    /// </summary>
    public enum FindOp
    {
        Find,
        FindPrev,
        FindNext,
        Replace,
        ReplaceAll
    }

    /// <summary>
    /// The find/replace preferences, kept in x9View.find.xml in the program's folder.
    /// </summary>
    public class FindOptions
    {
        /// <summary>
        /// The path is rebuilt on each access from the program's base directory.
        /// </summary>
        private static string FileName { get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "x9View.find.xml"); } }

        public bool MatchCase { get; set; }
        public bool UseRegExp { get; set; }
        public bool MatchWhole { get; set; }
        public bool SearchUp { get; set; }
        public string RecordType { get; set; }
        public string FieldType { get; set; }
        public List<string> RecentFinds { get; set; }
        public List<string> RecentReplaces { get; set; }

        public void Read()
        {
            // Defaults are set before the file check, so a missing file still leaves empty
            // histories and "Any" for both type filters.
            RecentFinds = new List<string>();
            RecentReplaces = new List<string>();
            RecordType = FieldType = "Any";
            if (!File.Exists(FileName)) return;
            XElement r = XDocument.Load(FileName).Root;
            MatchCase = (bool)r.Element("MatchCase");
            UseRegExp = (bool)r.Element("UseRegExp");
            MatchWhole = (bool)r.Element("MatchWhole");
            SearchUp = (bool)r.Element("SearchUp");
            // Casting an XElement to string gives null when the element is missing.
            RecordType = (string)r.Element("RecordType");
            FieldType = (string)r.Element("FieldType");
            // Repeated Find elements are read in document order, which keeps the history order
            // that Write stored.
            RecentFinds = r.Elements("Find").Select(e => e.Value).ToList();
            RecentReplaces = r.Elements("Replace").Select(e => e.Value).ToList();
        }

        public void Write()
        {
            // The whole file is rewritten. Each history entry becomes its own Find or Replace
            // element, in list order.
            new XElement("FindOptions", new XElement("MatchCase", MatchCase), new XElement("UseRegExp", UseRegExp), new XElement("MatchWhole", MatchWhole),
                new XElement("SearchUp", SearchUp), new XElement("RecordType", RecordType), new XElement("FieldType", FieldType),
                RecentFinds.Select(s => new XElement("Find", s)), RecentReplaces.Select(s => new XElement("Replace", s))).Save(FileName);
        }
    }

    /// <summary>
    /// The modeless find/replace dialog. Its buttons raise Execute; picking a record type raises
    /// RecordTypeChanged, whose handler fills in that record's field names.
    /// </summary>
    public class FindDlg : Form
    {
        public class ExecuteEventArgs : EventArgs
        {
            /// <summary>
            /// Only the operation travels with the event. The search text and options are read from
            /// the dialog's properties.
            /// </summary>
            public FindOp m_op;
        }

        public class RecordTypeChangedEventArgs : EventArgs
        {
            public string recType;
            /// <summary>
            /// The handler fills this list. If it stays null, the field list holds only "Any".
            /// </summary>
            public List<string> fields;
        }

        public delegate void ExecuteEventHandler(object sender, ExecuteEventArgs e);
        public delegate void RecordTypeChangedEventHandler(object sender, RecordTypeChangedEventArgs e);

        public event ExecuteEventHandler Execute;
        public event RecordTypeChangedEventHandler RecordTypeChanged;
        public event EventHandler DialogClosed;

        private readonly ComboBox m_findWhat = new ComboBox();
        private readonly ComboBox m_replaceWith = new ComboBox();
        private readonly ComboBox m_records = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly ComboBox m_fields = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
        private readonly CheckBox m_matchCase = new CheckBox { Text = "Match case" };
        private readonly CheckBox m_regexp = new CheckBox { Text = "Use regular expressions" };
        private readonly CheckBox m_whole = new CheckBox { Text = "Match whole field" };
        private readonly CheckBox m_up = new CheckBox { Text = "Search up" };
        private readonly Button m_replace = new Button { Text = "Replace" };
        private readonly Button m_replaceAll = new Button { Text = "Replace All" };
        private readonly Label m_replaceLabel = new Label { Text = "Replace with:" };

        public FindDlg()
        {
            Text = "Find/Replace";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ClientSize = new Size(440, 230);
            // TopMost keeps the modeless dialog above the viewer while the user works in it.
            // SetNoTopMost can turn this off.
            TopMost = true;
            var find = new Button { Text = "Find Next" };
            var close = new Button { Text = "Close" };
            Control[,] rows =
            {
                { new Label { Text = "Find what:" }, m_findWhat, find },
                { m_replaceLabel, m_replaceWith, m_replace },
                { new Label { Text = "Record:" }, m_records, m_replaceAll },
                { new Label { Text = "Field:" }, m_fields, close },
            };
            for (int i = 0; i < rows.GetLength(0); i++)
            {
                // Each row steps down by 30 pixels. Labels sit 2 pixels below their combo box to
                // line up with its text; for example, row 2 puts its label at 70 and its combo at
                // 68.
                rows[i, 0].SetBounds(8, 10 + i * 30, 90, 22);
                rows[i, 1].SetBounds(100, 8 + i * 30, 220, 22);
                rows[i, 2].SetBounds(330, 8 + i * 30, 100, 24);
                Controls.AddRange(new[] { rows[i, 0], rows[i, 1], rows[i, 2] });
            }
            CheckBox[] boxes = { m_matchCase, m_regexp, m_whole, m_up };
            // i % 2 picks the column and i / 2 picks the row. For example, m_up (i = 3) lands at x
            // 208, y 161.
            for (int i = 0; i < boxes.Length; i++) boxes[i].SetBounds(8 + (i % 2) * 200, 135 + (i / 2) * 26, 195, 22);
            Controls.AddRange(boxes);
            find.Click += (s, e) => OnExecute(FindOp.Find);
            m_replace.Click += (s, e) => OnExecute(FindOp.Replace);
            m_replaceAll.Click += (s, e) => OnExecute(FindOp.ReplaceAll);
            // Close only raises DialogClosed. Hiding the dialog is left to the handler.
            close.Click += (s, e) => { if (DialogClosed != null) DialogClosed(this, EventArgs.Empty); };
            // Any change of record, including one made by setting RecordType in code, rebuilds the
            // field list.
            m_records.SelectedIndexChanged += (s, e) => FillFields((string)m_records.SelectedItem);
            // Enter in the dialog triggers Find.
            AcceptButton = find;
        }

        private void OnExecute(FindOp op)
        {
            // The text searched for goes to the top of its history.
            Remember(m_findWhat);
            // The replace text is saved to its history for both Replace and ReplaceAll.
            if (op != FindOp.Find) Remember(m_replaceWith);
            if (Execute != null) Execute(this, new ExecuteEventArgs { m_op = op });
        }

        /// <summary>
        /// Removing and then inserting moves the text to the top without creating a duplicate. For
        /// example, items ["b","a"] with text "a" become ["a","b"]. Empty text is not stored.
        /// </summary>
        private static void Remember(ComboBox box)
        {
            string s = box.Text;
            if (s.Length == 0) return;
            box.Items.Remove(s);
            box.Items.Insert(0, s);
            // The text is set again so the edit box still shows s after the item list has changed.
            box.Text = s;
        }

        private void FillFields(string recType)
        {
            m_fields.Items.Clear();
            // "Any" is always the first field, and selecting index 0 at the end resets FieldType
            // to "Any" on every record change.
            m_fields.Items.Add("Any");
            // A null record or "Any" skips the event, so the list keeps only "Any".
            if (recType != null && recType != "Any" && RecordTypeChanged != null)
            {
                var e = new RecordTypeChangedEventArgs { recType = recType };
                RecordTypeChanged(this, e);
                if (e.fields != null) m_fields.Items.AddRange(e.fields.ToArray());
            }
            m_fields.SelectedIndex = 0;
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // Closing only hides the dialog, so it keeps its settings for the next search.
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                if (DialogClosed != null) DialogClosed(this, EventArgs.Empty);
            }
            base.OnFormClosing(e);
        }

        public void SetTopMost() { TopMost = true; }
        public void SetNoTopMost() { TopMost = false; }

        public bool MatchCase { get { return m_matchCase.Checked; } set { m_matchCase.Checked = value; } }
        public bool UseRegexp { get { return m_regexp.Checked; } set { m_regexp.Checked = value; } }
        public bool MatchWhole { get { return m_whole.Checked; } set { m_whole.Checked = value; } }
        public bool SearchUp { get { return m_up.Checked; } set { m_up.Checked = value; } }
        public string FindWhat { get { return m_findWhat.Text; } }
        public string ReplaceWith { get { return m_replaceWith.Text; } }

        public List<string> FindWhat_History
        {
            // The getter returns a new list copied from the items, so changing it does not change
            // the combo box.
            get { return m_findWhat.Items.Cast<string>().ToList(); }
            // Null clears the history.
            set { m_findWhat.Items.Clear(); m_findWhat.Items.AddRange((value ?? new List<string>()).ToArray()); }
        }

        public List<string> ReplaceWith_History
        {
            get { return m_replaceWith.Items.Cast<string>().ToList(); }
            set { m_replaceWith.Items.Clear(); m_replaceWith.Items.AddRange((value ?? new List<string>()).ToArray()); }
        }

        public List<string> Records
        {
            set
            {
                m_records.Items.Clear();
                // "Any" is put first only if the caller's list does not already contain it.
                if (!value.Contains("Any")) m_records.Items.Add("Any");
                m_records.Items.AddRange(value.ToArray());
            }
        }

        public string RecordType
        {
            // No selection is reported as "Any".
            get { return (string)m_records.SelectedItem ?? "Any"; }
            // Setting this rebuilds and resets the field list, so set RecordType before FieldType.
            set { m_records.SelectedItem = value; }
        }

        public string FieldType
        {
            get { return (string)m_fields.SelectedItem ?? "Any"; }
            set { m_fields.SelectedItem = value; }
        }

        public bool DoReplace
        {
            // False hides the replace row and both replace buttons, leaving a find-only dialog.
            set { m_replaceLabel.Visible = m_replaceWith.Visible = m_replace.Visible = m_replaceAll.Visible = value; }
        }
    }
}
