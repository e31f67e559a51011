using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace x9View
{
    public delegate void SelectByErrorEventHandler(object sender, SelectByErrorEventArgs e);
    delegate void SelectedItemChangedEventHandler(AnalyzeLog log, SelectedItemChangedEventArgs e);
    delegate void ExportLogEventHandler(AnalyzeLog log, EventArgs e);

    /// <summary>The items whose message matches the one the user picked.</summary>
    public class SelectByErrorEventArgs : EventArgs
    {
        public List<AnalyzeLogItem> Items { get; private set; }

        public SelectByErrorEventArgs(List<AnalyzeLogItem> items)
        {
            Items = items;
        }
    }

    public class SelectedItemChangedEventArgs : EventArgs
    {
        public int selectedIndex;
        public AnalyzeLogItem selectedItem;
    }

    /// <summary>A sort key of the analysis log: a column and its order.</summary>
    public class SortPair
    {
        public string guid;
        public SortOrder order;

        public SortPair(string guid, SortOrder order)
        {
            this.guid = guid;
            this.order = order;
        }
    }

    /// <summary>Message boxes of the viewer, shown in front of its dialogs.</summary>
    public static class MessageBoxEx
    {
        public static DialogResult Show(string text, string caption)
        {
            return MessageBox.Show(text, caption);
        }

        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons)
        {
            return MessageBox.Show(text, caption, buttons);
        }
    }
}
