/*
 * A modal dialog for choosing sort keys for the analysis log. It builds one row per sort level,
 * each with a key combo and an order combo. The key combo lists "(none)" plus the titles of the
 * visible columns, and each row is preset from the column whose SortIndex equals that row. When
 * the dialog closes with OK, every column's sort is cleared and the chosen rows are written back
 * in row order.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace x9View
{
    /// <summary>
    /// Picks up to LogColumn.MAX_SORT sort keys of the analysis log among the visible columns; OK
    /// writes them into the columns' SortIndex and SortOrder.
    /// </summary>
    public class SortDialog : Form
    {
        private readonly LogColumn[] m_columns;
        private readonly ComboBox[] m_keys = new ComboBox[LogColumn.MAX_SORT];
        private readonly ComboBox[] m_orders = new ComboBox[LogColumn.MAX_SORT];

        public SortDialog(LogColumn[] columns)
        {
            m_columns = columns;
            Text = "Arrange By";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            // The height grows by 30 pixels per sort level. For example, three levels would give
            // 130.
            ClientSize = new Size(360, 40 + LogColumn.MAX_SORT * 30);
            string[] titles = new[] { "(none)" }.Concat(columns.Where(c => c.Visible).Select(c => c.Title)).ToArray();
            for (int i = 0; i < LogColumn.MAX_SORT; i++)
            {
                m_keys[i] = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
                m_keys[i].Items.AddRange(titles);
                // Hidden columns are ignored, so a hidden column's sort setting shows as "(none)".
                LogColumn key = columns.FirstOrDefault(c => c.SortIndex == i && c.Visible);
                m_keys[i].SelectedItem = key == null ? titles[0] : key.Title;
                m_orders[i] = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
                m_orders[i].Items.AddRange(new object[] { SortOrder.Ascending.ToString(), SortOrder.Descending.ToString() });
                // Any stored order other than "Descending", including "None", shows as Ascending.
                m_orders[i].SelectedItem = key != null && key.SortOrder == SortOrder.Descending.ToString() ? m_orders[i].Items[1] : m_orders[i].Items[0];
                m_keys[i].SetBounds(8, 8 + i * 30, 200, 22);
                m_orders[i].SetBounds(216, 8 + i * 30, 136, 22);
                Controls.Add(m_keys[i]);
                Controls.Add(m_orders[i]);
            }
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            ok.SetBounds(196, ClientSize.Height - 30, 75, 24);
            cancel.SetBounds(277, ClientSize.Height - 30, 75, 24);
            Controls.Add(ok);
            Controls.Add(cancel);
            AcceptButton = ok;
            CancelButton = cancel;
        }

        protected override void OnClosed(EventArgs e)
        {
            if (DialogResult == DialogResult.OK)
            {
                foreach (LogColumn c in m_columns)
                {
                    // All columns are cleared, hidden ones included, so only the rows chosen here
                    // keep a sort.
                    c.SortIndex = -1;
                    c.SortOrder = SortOrder.None.ToString();
                }
                int n = 0;
                for (int i = 0; i < LogColumn.MAX_SORT; i++)
                {
                    // A row whose title matches no visible column is skipped. The SortIndex < 0
                    // test skips a column already picked in an earlier row, so a repeated title
                    // counts once.
                    LogColumn c = m_columns.FirstOrDefault(k => k.Visible && k.Title == (string)m_keys[i].SelectedItem && k.SortIndex < 0);
                    if (c == null) continue;
                    // n packs the indices together. For example, with row 0 at "(none)" and row 1
                    // at a column, that column gets SortIndex 0.
                    c.SortIndex = n++;
                    c.SortOrder = (string)m_orders[i].SelectedItem;
                }
            }
            base.OnClosed(e);
        }
    }
}
