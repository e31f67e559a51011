/*
 * Shows analysis log items in a virtual-mode list whose rows are built on demand, and lets the
 * user filter, sort, select, rearrange columns and export them. AddMessage and Remove edit the
 * full message list, and DoRefresh rebuilds the visible list from it by dropping ignored items
 * (and warnings when they are turned off). DoRefresh then sets the row count, reselects the
 * remembered item and writes the totals to the optional count labels. Each row's cells come from
 * FormatColumnDataForDisplay, using each header's Tag as an index into the shared LogColumn array.
 * That array is loaded from X9View.GlobalSettings at construction and written back when the
 * control is disposed. HeaderControl hooks the native header so right clicks reach OnColumnClick,
 * and BeginUpdate/EndUpdate set flags that hold back selection events and label updates during
 * batch changes.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.IO;
using MelsaRia.X9;
using Microsoft.Win32;
using System.Drawing;

namespace x9View
{         
#region class AnalyzeLog
    /// <summary>
    /// List view control holding two message lists: every added item, and the filtered subset whose
    /// positions are the virtual row numbers.
    /// </summary>
    class AnalyzeLog : ListView
    {
        #region Constants
        
        #endregion

        #region Data members

        /// <summary>
        /// Only entry of the row context menu built in OnMouseClick; clicking it runs
        /// OnSelectByError.
        /// </summary>
        MenuItem selectByError;
        MenuItem resolve;
        /// <summary>
        /// Created in OnCreateControl, once the list has a native handle to ask for its header.
        /// </summary>
        HeaderControl headerControl;
        /// <summary>
        /// Every message added through AddMessage, kept in the order produced by the last sort.
        /// </summary>
        List<AnalyzeLogItem> m_allMessages;
        /// <summary>
        /// Replaced with a new list by each DoRefresh; row N of the control is element N here, so
        /// every index from SelectedIndices is read against this list.
        /// </summary>
        List<AnalyzeLogItem> m_visibleMessages;
        /// <summary>
        /// The count and status labels below are supplied from outside through setters and start as
        /// null; UpdateButtons skips any that are still null.
        /// </summary>
        Label lbWarnings;
        Label lbErrors;
        Label lbThresholdCount;
        Label lbRejectCount;
        Label lbStatus;

        /// <summary>
        /// Item to reselect on the next DoRefresh; AddMessage points it at the newest item, and the
        /// selection handlers keep it in step with the user.
        /// </summary>
        AnalyzeLogItem m_selectedItem;
        bool warningsEnabled;
        /// <summary>
        /// When set, the item column also shows the item's CBI value in parentheses.
        /// </summary>
        bool useAbsolute;

        // The columns for display
        LogColumn [] m_columns;

        // Set to disable selection setting during setItem calls
        bool m_disableSelection;

        bool m_isFRB;

        /// <summary>
        /// True between BeginUpdate and EndUpdate; it stops UpdateButtons and
        /// OnSelectedIndexChanged from acting while a batch change is under way.
        /// </summary>
        bool m_disableUpdate;

        // The selected column by ID.
        string selectedColumn;
        /// <summary>
        /// The Selected Error event
        /// </summary>
        public event SelectByErrorEventHandler SelectByError;

        /// <summary>
        /// Starts as an empty delegate so it can be invoked without a null check; raised from
        /// OnSelectedIndexChanged.
        /// </summary>
        public SelectedItemChangedEventHandler SelectionChanged = 
            delegate(AnalyzeLog log, SelectedItemChangedEventArgs e) {};
        /// <summary>
        /// Also starts as an empty delegate; raised by the Export entry of the column menu.
        /// </summary>
        public ExportLogEventHandler ExportLog =
            delegate(AnalyzeLog log, EventArgs e) {};

        // Control variables
        bool m_doDisplay;
        /// <summary>
        /// Raised by BeginUpdate and lowered by EndUpdate.
        /// </summary>
        int m_updateCount;
        // The item selected when the context menu was opened.
        int m_contextItem = -1;
        #region ListBox

        [System.Runtime.InteropServices.DllImport("user32")]
        public static extern bool ListViewColumnOrder(
            IntPtr hWnd, int msg, int wParam, IntPtr lParam);

        #endregion
        #endregion
        #region Methods

        /// <summary>
        /// Returns the error level of the supplied item
        /// </summary>
        /// <param name="logItem"> The item</param>
        /// <returns> The error level of the item</returns>
        ErrorLevel GetErrorLevel(AnalyzeLogItem logItem)
        {
            // Ignore is tested first, so an ignored warning still counts as NoError and DoRefresh
            // leaves it out.
            if (logItem.Ignore)
            {
                return ErrorLevel.NoError;
            }

            if (logItem.IsWarning)
            {
                return ErrorLevel.Warning;
            }

            // Anything neither ignored nor a warning is treated as an error.
            return ErrorLevel.Error;
        }

        /// <summary>
        /// Gathers every visible item whose display text matches the row under the last right click
        /// and hands that list to SelectByError subscribers.
        /// </summary>
        public void OnSelectByError()
        {
            if (SelectByError != null) 
            {
                // m_contextItem is only meaningful after OnMouseClick has recorded the selected
                // row at right click, so a selection is required.
                if (0 < SelectedIndices.Count)
                {
                    // Matching is by the full formatted message text, so items match only when
                    // their text is identical, not when they merely share a code.
                    string selectedMsg = AnalyzeLogItemExtensions.FormatForDisplay(m_visibleMessages[m_contextItem]); ;
                    List<AnalyzeLogItem> items = new List<AnalyzeLogItem>();
                    foreach (AnalyzeLogItem item in m_visibleMessages)
                    {
                        string itemMsg = AnalyzeLogItemExtensions.FormatForDisplay(item);
                        if (selectedMsg == itemMsg)
                        {
                            items.Add(item);
                        }
                    }
                    SelectByError(this, new SelectByErrorEventArgs(items));
                }
            }
        }
        
        /// <summary>
        /// Tells whether any visible item carries an item index above zero, which is the same test
        /// FormatColumnDataForDisplay uses to show an item number; for example, two items with
        /// ItemIndex 0 and 4 give true.
        /// </summary>
        public bool HasBadItems
        {
            get
            {
                bool result = false;
                foreach (AnalyzeLogItem item in m_visibleMessages)
                {
                    if (0 < item.ItemIndex)
                    {
                        result = true;
                        break;
                    }
                }
                return result;
            }
        }
        #endregion

        #region Properties

        /// <summary>
        /// Write-only; it does not refresh, so the new setting shows up as rows are fetched again
        /// or in the next Write.
        /// </summary>
        public bool UseAbsolute
        {
            set { useAbsolute = value; }
        }
        public Label WarningsButton
        {
            set { lbWarnings = value; }
        }
        
        /// <summary>
        /// ErrorsC label, default is NULL
        /// </summary>
        public Label ErrorsButton
        {
            set { lbErrors = value; }
        }
        
        public Label ThresholdCountButton
        {
            set { lbThresholdCount = value; }
        }
        
        public Label RejectCountButton
        {
            set { lbRejectCount = value; }
        }
        
        /// <summary>
        /// StatusC label, default is NULL
        /// </summary>
        public Label StatusButton
        {
            set { lbStatus = value; }
        }
        
        /// <summary>
        /// Hides ListView.Items and returns the filtered visible list, not all messages; DoRefresh
        /// replaces the list, so a reference kept from here goes stale after the next refresh.
        /// </summary>
        public List<AnalyzeLogItem> Items
        {
            get { return m_visibleMessages; }
        }

        /// <summary>
        /// Rebuilds the header columns from m_columns in DisplayIndex order and stores each
        /// column's array index in the header Tag, which the rest of the class uses to map a header
        /// back to its LogColumn.
        /// </summary>
        private void SetColumns()
        {
            this.Columns.Clear();

            int i;
            // First hide all use
            for (i = 0; i < m_columns.Length; i++)
            {
                if (!m_columns[i].Visible)
                {
                    m_columns[i].DisplayIndex = -1;
                }
            }

            // For each display slot, the first column claiming that slot is added; slots nobody
            // claims are skipped, so gaps close up. Stored indexes 0 and 2 end up as the first and
            // second headers.
            for (i = 0; i < m_columns.Length; i++)
            {
                for (int j = 0; j < m_columns.Length; j++)
                {
                    LogColumn lc = m_columns[j];

                    if (lc.DisplayIndex == i)
                    {
                        if (!lc.Visible)
                        {
                            break;
                        }

                        ColumnHeader ch = new ColumnHeader();
                        ch.Text = lc.Title;
                        ch.Width = lc.Width;
                        ch.Tag = j;

                        Columns.Add(ch);
                        break;
                    }
                }
            }
        }
        #endregion


        #region Events handlers
        #endregion

        /// <summary>
        /// Column settings come from the global settings when present; otherwise the list starts
        /// with no columns at all.
        /// </summary>
        public AnalyzeLog()
        {
            m_disableUpdate = false;
            if (X9View.GlobalSettings != null)
            {
                m_columns = X9View.GlobalSettings.LogColumns;
            }
            else
            {
                m_columns = new LogColumn[0];
            }
            SetColumns();

            // m_visibleMessages is not created here; the final Display assignment runs DoRefresh,
            // which creates it.
            m_allMessages = new List<AnalyzeLogItem>();
            warningsEnabled = true;
            selectByError = new MenuItem("Select Items By Error", 
                new EventHandler(onClicked_selectByError));
            resolve = new MenuItem("Resolve");
            SelectedIndexChanged += new EventHandler(OnSelectedIndexChanged);

            RetrieveVirtualItem += new RetrieveVirtualItemEventHandler(
                OnRetrieveVirtualListItem);
            ColumnClick += new ColumnClickEventHandler(OnColumnClickEvent);

            AutoArrange = false;
            // Virtual mode means rows are never stored in the control; OnRetrieveVirtualListItem
            // builds each one from m_visibleMessages when asked.
            VirtualMode = true;
            View = View.Details;
            FullRowSelect = true;
            VirtualListSize = 0;
            // Single selection matches the rest of the class, which only ever reads
            // SelectedIndices[0].
            MultiSelect = false;
            BorderStyle = BorderStyle.None;
            m_selectedItem = null;
            Display = true;
        }

        /// <summary>
        /// A right-button press sets m_disableSelection so a selection change caused by right
        /// clicking does not raise SelectionChanged; the release clears it again.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Right)
            {
                m_disableSelection = true; ;
            }
            
            base.OnMouseDown (e);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Right)
            {
                m_disableSelection = false; ;
            }
            
            base.OnMouseUp (e);
        }

        /// <summary>
        /// Copies each shown header's current position and width back into its LogColumn through
        /// the Tag index, then saves the array; hidden columns keep their stored values because
        /// they have no header.
        /// </summary>
        protected override void Dispose (bool disposing)
        {
            foreach (ColumnHeader c in Columns)
            {
                LogColumn lc = m_columns[(int)c.Tag];

                lc.DisplayIndex = c.DisplayIndex;
                lc.Width = c.Width;
            }

            // Without global settings the layout changes are simply dropped.
            if (X9View.GlobalSettings != null)
            {
                X9View.GlobalSettings.LogColumns = m_columns;
                X9View.GlobalSettings.Save();
            }
            
            base.Dispose (disposing);
        }
        #region Data Methods

        /// <summary>
        /// Updates all the GUI controls off the current data object
        /// </summary>
        public void DoRefresh()
        {
            int nrErrors = 0;
            int nrWarnings = 0;
            int thresholdCount = 0;
            int rejectCount = 0;
            // Defaults to row 0, so the first row is selected whenever the remembered item is not
            // among the visible ones.
            int selectedIndex = 0;

            m_visibleMessages = new List<AnalyzeLogItem>();

            // With Display off the visible list stays empty and every count stays zero.
            if (Display)
            {
                foreach (AnalyzeLogItem logItem in m_allMessages)
                {
                    ErrorLevel level = GetErrorLevel(logItem);
                    
                    if (level == ErrorLevel.NoError)
                    {
                        continue;
                    }
                    if (!warningsEnabled && level == ErrorLevel.Warning)
                    {
                        continue;
                    }
                    // Records where the remembered item lands in the filtered list so the same
                    // item is selected again after filtering or sorting.
                    if (logItem == m_selectedItem)
                    {
                        selectedIndex = m_visibleMessages.Count;
                    }
                    m_visibleMessages.Add(logItem);
                    
                    if (level == ErrorLevel.Warning)
                    {
                        nrWarnings++;
                    }
                    else
                    {
                        nrErrors++;
                    }
                    // Threshold and reject totals count only items that passed the filters above.
                    if (logItem.Weight == FRB_Weight.THRESHOLD)
                    {
                        thresholdCount++;
                    }
                    else if (logItem.Weight == FRB_Weight.REJECT)
                    {
                        rejectCount++;
                    }
                }
            }
            // Setting the virtual size tells the control how many rows to request from
            // OnRetrieveVirtualListItem.
            VirtualListSize = m_visibleMessages.Count;
            if (0 < m_visibleMessages.Count)
            {
                EnsureVisible(selectedIndex);
                // Goes through base.Items because this class's own Items property returns the
                // message list instead of the control's rows.
                base.Items[selectedIndex].Selected = true;
            }

            // Update the controls
            UpdateButtons(nrErrors, nrWarnings, thresholdCount, rejectCount);

            // Redraw the GUI
            Refresh();
        }
        #endregion
        #region Button events
        /// <summary>
        /// Showing or hiding the warnings label also changes layout: UpdateButtons only places
        /// visible labels, so the labels after it move left or right.
        /// </summary>
        public bool WarningsEnabled
        {
            set
            {
                warningsEnabled = value;
                lbWarnings.Visible = warningsEnabled;
                DoRefresh();
            }
        }
        /// <summary>
        /// Only toggles label visibility and stores the flag; label positions are redone on the
        /// next DoRefresh.
        /// </summary>
        public bool IsFRB
        {
            set
            {
                if (lbThresholdCount != null)
                {
                    lbThresholdCount.Visible = value;
                }
                if (lbRejectCount != null)
                {
                    lbRejectCount.Visible = value;
                }
                if (lbStatus != null)
                {
                    lbStatus.Visible = value;
                }
                m_isFRB = value;
            }
        }

        /// <summary>
        /// The new item is not shown until the next DoRefresh or sort, at which point it becomes
        /// the selected row.
        /// </summary>
        public void AddMessage(AnalyzeLogItem logItem)
        {
            m_allMessages.Add(logItem);
            m_selectedItem = logItem;
        }
        
        /// <summary>
        /// Removes an item from the full list and picks what to select next; it does not refresh
        /// the display itself.
        /// </summary>
        public void Remove(AnalyzeLogItem logItem)
        {
            int index;

            if ((index = m_allMessages.IndexOf(logItem)) != -1)
            {
                // When the selected item is removed, selection moves to the next row, or the
                // previous row if it was last, or nowhere if it was alone. With five rows and row
                // 3 selected, the item at row 4 is chosen.
                if (logItem == m_selectedItem && SelectedIndices.Count > 0)
                {
                    // index is reused here as a visible-row number rather than a position in
                    // m_allMessages.
                    index = SelectedIndices[0];

                    if (index < VirtualListSize - 1)
                    {
                        m_selectedItem = m_visibleMessages[index + 1];
                    }
                    else if (index > 0)
                    {
                        m_selectedItem = m_visibleMessages[index - 1];
                    }
                    else
                    {
                        m_selectedItem = null;
                    }
                }
                else
                {
                    // Removing any item other than the selected one also forgets the selection, so
                    // the next refresh selects row 0.
                    m_selectedItem = null;
                }
                m_allMessages.Remove(logItem);
            }
        }
        /// <summary>
        /// Writes totals to the labels and packs the visible ones left to right, 5 pixels apart,
        /// starting after the errors label. If the errors label ends at x=80, the warnings label is
        /// moved to 85; the errors label itself is never moved.
        /// </summary>
        private void UpdateButtons(int nrErrors, int nrWarnings, 
            int thresholdCount, int rejectCount)
        {
            // Skipped entirely during a BeginUpdate batch; EndUpdate's refresh brings the labels
            // up to date.
            if (!m_disableUpdate)
            {
                int left = 0;
                if (lbErrors != null)
                {
                    string errStr = ((Display)?(nrErrors):(0)).ToString() + 
                        " Errors";
                    lbErrors.Text = errStr;
                    left = lbErrors.Right + 5;
                }
                if (lbWarnings != null)
                {
                    string warningStr = ((Display)?(nrWarnings):(0)).ToString() + 
                        " Warnings";
                    lbWarnings.Text = warningStr;
                    if (lbWarnings.Visible)
                    {
                        if (lbWarnings.Left != left)
                        {
                            lbWarnings.Location = new Point(left, 
                                lbWarnings.Top);
                        }
                        left = lbWarnings.Right + 5;
                    }
                }
                if (lbThresholdCount != null)
                {
                    string thresholdStr = ((Display)?(thresholdCount):(0)).ToString() + 
                        " Threshold";
                    lbThresholdCount.Text = thresholdStr;
                    if (lbThresholdCount.Visible)
                    {
                        if (lbThresholdCount.Left != left)
                        {
                            lbThresholdCount.Location = new Point(left, 
                                lbThresholdCount.Top);
                        }
                        left = lbThresholdCount.Right + 5;
                    }
                }
                if (lbRejectCount != null)
                {
                    string rejectStr = ((Display)?(rejectCount):(0)).ToString() + 
                        " Reject";
                    lbRejectCount.Text = rejectStr;
                    if (lbRejectCount.Visible)
                    {
                        if (lbRejectCount.Left != left)
                        {
                            lbRejectCount.Location = new Point(left, 
                                lbRejectCount.Top);
                        }
                        left = lbRejectCount.Right + 5;
                    }
                }
                if (lbStatus != null)
                {
                    // The status fails on any reject or on more than 100 threshold items: 100
                    // threshold items still pass, 101 are rejected.
                    bool fail = rejectCount > 0 || 100 < thresholdCount;
                    // With Display off the status text is empty.
                    string statusStr = (Display) ? 
                        ((fail) ? ("REJECTED") : 
                        ("PASSED")) : ("");
                    lbStatus.Text = statusStr;
                    lbStatus.ForeColor = (fail) ? (Color.Red) : (Color.Black);
                    if (lbStatus.Visible)
                    {
                        if (lbStatus.Left != left)
                        {
                            lbStatus.Location = new Point(left, 
                                lbStatus.Top);
                        }
                        left = lbStatus.Right + 5;
                    }
                }
            }
        }
        #endregion   

        #region Sort


        /// <summary>
        /// Multi-key comparison for sorting. Sort level 0, then 1, and so on up to MAX_SORT, uses
        /// the shown column with that SortIndex; the loop stops at the first level with no such
        /// column or at the first key that differs.
        /// </summary>
        private int CompareLogItems(AnalyzeLogItem l, AnalyzeLogItem r)
        {
            int result = 0;

            for (int i = 0; i < LogColumn.MAX_SORT; i++)
            {
                LogColumn column = null;

                // Only columns present as headers are searched, so a hidden column never takes
                // part in sorting even if it has a SortIndex.
                foreach (ColumnHeader c in Columns)
                {
                    LogColumn lc = m_columns[(int)c.Tag];

                    if (lc.SortIndex == i)
                    {
                        column = lc;
                        break;
                    }
                }

                if (column == null)
                {
                    break;
                }

                if (column.Guid == LogColumn.TheErrorNumberID)
                {
                    // Warnings rank 1 and errors rank 2, so the two levels can be compared as
                    // numbers.
                    result = (r.IsWarning ? 1 : 2) - (l.IsWarning ? 1 : 2);
                }
                else if (column.Guid == LogColumn.TheCashLetterID)
                {
                    // Every key is right minus left, which orders descending by default. With
                    // l.CashLetterIndex 2 and r 5 the result is 3, putting l after r; ascending
                    // flips it to -3.
                    result = r.CashLetterIndex - l.CashLetterIndex;
                }
                else if (column.Guid == LogColumn.TheBundleID)
                {
                    result = r.BundleIndex - l.BundleIndex;
                }
                else if (column.Guid == LogColumn.TheItemID)
                {
                    result = r.ItemIndex - l.ItemIndex;
                }
                else if (column.Guid == LogColumn.TheRecordID)
                {
                    result = r.RecordIndex - l.RecordIndex;
                }
                else if (column.Guid == LogColumn.TheCrecordID)
                {
                    result = r.RecordNumber - l.RecordNumber;
                }
                else if (column.Guid == LogColumn.TheLogMessageID)
                {
                    result = AnalyzeLogItemExtensions.FormatForDisplay(r).CompareTo(AnalyzeLogItemExtensions.FormatForDisplay(l));
                }
                else if (column.Guid == LogColumn.TheFieldID)
                {
                    result = r.FieldIndex - l.FieldIndex;
                }
                else if (column.Guid == LogColumn.TheECEID)
                {
                    result = r.ECE.CompareTo(l.ECE);
                }
                else if (column.Guid == LogColumn.TheAmountID)
                {
                    result = r.Amount.CompareTo(l.Amount);
                }
                else if (column.Guid == LogColumn.TheFileOffsetID)
                {
                    // The file offset column displays the weight (REJ/THR), so it sorts by the
                    // weight's numeric value.
                    result = (int)r.Weight - (int)l.Weight;
                }
                else if (column.Guid == LogColumn.TheLogCodeID)
                {
                    frbCode rFrbCode = r.Code as frbCode;
                    frbCode lFrbCode = l.Code as frbCode;
                    // Codes that are not frbCode sort as code 0.
                    int rLogCode = (rFrbCode != null) ? (rFrbCode.ErrorCode) : (0);
                    int lLogCode = (lFrbCode != null) ? (lFrbCode.ErrorCode) : (0);

                    result = rLogCode - lLogCode;
                }

                // Sort order is stored as the enum's name string, so it is compared against the
                // name rather than the enum value.
                if (column.SortOrder == SortOrder.Ascending.ToString())
                {
                    result *= -1;
                }

                if (result != 0)
                {
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Sorts the full list with the current column keys and rebuilds the visible rows.
        /// </summary>
        public void Sort()
        {
            m_allMessages.Sort (new Comparison<AnalyzeLogItem> (CompareLogItems));
            DoRefresh();
        }

        // Support multiple sort orders, primary sort first.
        public SortPair[] ColumnSort 
        { 
            set
            {
                // Clears every key first, then gives each pair's column the pair's array position
                // as its level. A guid that matches no column leaves that level empty, which ends
                // the comparison there. Setting keys does not re-sort.
                foreach (LogColumn c in m_columns)
                {
                    c.SortOrder = SortOrder.None.ToString();
                    c.SortIndex = -1;
                }

                for (int i = 0; i < value.Length; i++)
                {
                    foreach (LogColumn c in m_columns)
                    {
                        if (c.Guid == value[i].guid)
                        {
                            c.SortOrder = value[i].order.ToString();
                            c.SortIndex = i;
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Makes one column the only sort key. With SortOrder.None the order toggles: ascending
        /// becomes descending and anything else becomes ascending, so the first click on an
        /// unsorted column sorts ascending.
        /// </summary>
        void Sort(string column, SortOrder order)
        {
            foreach (LogColumn c in m_columns)
            {
                if (c.Guid == column)
                {
                    if (order == SortOrder.None)
                    {
                        c.SortOrder = (c.SortOrder == SortOrder.Ascending.ToString()) ? 
                            SortOrder.Descending.ToString() : 
                            SortOrder.Ascending.ToString();
                    }
                    else
                    {
                        c.SortOrder = order.ToString();
                    }
                    c.SortIndex = 0;
                    continue;
                }

                c.SortOrder = SortOrder.None.ToString();
                c.SortIndex = -1;
            }

            // Inside the update batch no selection events fire; EndUpdate itself runs DoRefresh
            // with selection suppressed, and the following DoRefresh runs again outside the batch.
            BeginUpdate();
            m_allMessages.Sort (new Comparison<AnalyzeLogItem> (CompareLogItems));
            EndUpdate();

            DoRefresh();
        }
        #endregion

        #region Mirrored Methods
        /// <summary>
        /// Writes the visible rows as quoted comma-separated text: a version line, a title line,
        /// then one line per message, each ended by CRLF.
        /// </summary>
        public void Write(StreamWriter writer)
        {
            List<LogColumn> lcs = new List<LogColumn>();
            string buffer = "\"x9Viewer v" + Application.ProductVersion + "\"\r\n";

            writer.Write(buffer);

            // Walks display positions from left to right so the output columns follow the
            // on-screen order; the error number column is never written because its cells are
            // always blank.
            for (int index = 0; index < Columns.Count; index++)
            {
                foreach (ColumnHeader c in Columns)
                {
                    if (c.DisplayIndex == index)
                    {
                        LogColumn lc = m_columns[(int)c.Tag];

                        if (lc.Guid == LogColumn.TheErrorNumberID)
                        {
                            break;
                        }
                        lcs.Add(lc);
                        break;
                    }
                }
            }

            writer.Write("\"" + lcs[0].Title + "\""); 
            for (int index = 1; index < lcs.Count; index++)
            {
                writer.Write(",\"" + lcs[index].Title + "\""); 
            }
            writer.Write("\r\n");

            foreach (AnalyzeLogItem item in m_visibleMessages)
            {
                // Cell text comes from the same formatter the list uses, so the export matches
                // what is displayed, including the absolute item option.
                string data = FormatColumnDataForDisplay(item, lcs[0].Guid, useAbsolute);
                writer.Write("\"" + data + "\""); 
                for (int index = 1; index < lcs.Count; index++)
                {
                    data = FormatColumnDataForDisplay(item, lcs[index].Guid, useAbsolute);
                    writer.Write(",\"" + data + "\""); 
                }
                writer.Write("\r\n");
            }
        }

        protected override void OnCreateControl()
        {
            base.OnCreateControl();

            // HeaderControl needs the list's native handle, which exists only after the base
            // creation step.
            headerControl = new HeaderControl(this); 
        }

        /// <summary>
        /// Moves selection one row down, stopping at the last row; with nothing selected it goes to
        /// row 0.
        /// </summary>
        public void SelectNext()
        {
            int index = 0;

            if (VirtualListSize == 0)
            {
                return;
            }

            if (SelectedIndices.Count > 0)
            {
                index = SelectedIndices[0] + 1;
                if (index > VirtualListSize - 1)
                {
                    index = VirtualListSize - 1;
                }
            }
            BeginUpdate();
            SelectedIndices.Clear();
            EnsureVisible (index);
            SelectedIndices.Add (index);
            // The item is stored before EndUpdate because EndUpdate's refresh reselects
            // m_selectedItem; the explicit OnSelectedIndexChanged afterwards raises
            // SelectionChanged, which the batch held back.
            m_selectedItem = m_visibleMessages[index];
            EndUpdate();
            OnSelectedIndexChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Moves selection one row up, stopping at row 0; with nothing selected it goes to the last
        /// row.
        /// </summary>
        public void SelectPrevious()
        {
            int index = VirtualListSize - 1;

            if (VirtualListSize == 0)
            {
                return;
            }

            if (SelectedIndices.Count > 0)
            {
                index = SelectedIndices[0] - 1;

                if (index < 1)
                {
                    index = 0;
                }
            }
            BeginUpdate();
            SelectedIndices.Clear();
            EnsureVisible (index);
            SelectedIndices.Add (index);
            m_selectedItem = m_visibleMessages[index];
            EndUpdate();
            OnSelectedIndexChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Records the newly selected item and raises SelectionChanged, unless a right click or an
        /// update batch is in progress.
        /// </summary>
        void OnSelectedIndexChanged(Object sender, EventArgs e)
        {
            if (!m_disableSelection && !m_disableUpdate && 
                SelectedIndices.Count > 0)
            {
                int selectedIndex = SelectedIndices[0];

                m_selectedItem = m_visibleMessages[selectedIndex];

                SelectedItemChangedEventArgs eArgs =
                    new SelectedItemChangedEventArgs();

                eArgs.selectedIndex = selectedIndex;
                eArgs.selectedItem = m_selectedItem;

                SelectionChanged(this, eArgs);
            }
        }


        /// <summary>
        /// Builds the row the virtual list asks for; each cell's column is found through the header
        /// Tag, so cell order follows header order.
        /// </summary>
        void OnRetrieveVirtualListItem(object sender, 
            RetrieveVirtualItemEventArgs e)
        {
            AnalyzeLogItem logItem = m_visibleMessages[e.ItemIndex];
            string [] columnText = new string[Columns.Count];

            for (int j = 0; j < Columns.Count; j++)
			{
                LogColumn c = m_columns[(int)Columns[j].Tag];

                columnText[j] = FormatColumnDataForDisplay(
                    logItem, c.Guid, useAbsolute);
            }
            e.Item = new ListViewItem(columnText);

            ErrorLevel level = GetErrorLevel (logItem);

            // Image 1 marks a warning and 2 anything else; ignored items never get here because
            // DoRefresh filters them out.
            e.Item.ImageIndex = (level == ErrorLevel.Warning) ? 1 : 2;
        }

        /// <summary>
        /// A left click on a header toggles the sort on that column.
        /// </summary>
        public void OnColumnClickEvent(object sender, 
            ColumnClickEventArgs e)
        {
            LogColumn c = m_columns[(int)Columns[e.Column].Tag];

            Sort (c.Guid, SortOrder.None);
        }

        //Handle sorting and picking of column order
        public void OnColumnClick(MouseButtons button, int x, int y)
        {
            // Finds the column under x by adding widths in display order. With widths 100 and 60,
            // x=130 falls in the second column because 100 <= 130 < 160; an x past every column
            // leaves selectedColumn null.
            int right = 0;
            int left = 0;

            selectedColumn = null;

            for (int i = 0; selectedColumn == null && 
                i < Columns.Count; i++)
            {
                foreach (ColumnHeader c in Columns)
                {
                    if (c.DisplayIndex == i)
                    {
                        right = left + c.Width;

                        if (x >= left && x < right)
                        {
                            selectedColumn = 
                                m_columns[(int)c.Tag].Guid;
                            break;
                        }
                        left = right;
                        break;
                    }
                }
            }

            // The right-click menu offers sorting, sizing, a visibility toggle for every column,
            // an Arrange By entry for visible columns, and export; each column entry's Tag is its
            // index in m_columns.
            if (button == MouseButtons.Right)
            {
                MenuItem m;
                ContextMenu columnMenu = new ContextMenu();
                MenuItem arrangeBy = new MenuItem("Arrange By");

                columnMenu.MenuItems.Add (arrangeBy);
                columnMenu.MenuItems.Add (new MenuItem("Sort Ascending", 
                    new EventHandler (OnSortAscending)));
                columnMenu.MenuItems.Add (new MenuItem("Sort Descending", 
                    new EventHandler (OnSortDescending)));
                
                columnMenu.MenuItems.Add (new MenuItem("-"));

                columnMenu.MenuItems.Add (new MenuItem("Size Column to Fit", 
                    new EventHandler (OnSizeColumnToFit)));
                columnMenu.MenuItems.Add (new MenuItem("Size All Columns to Fit", 
                    new EventHandler (OnSizeAllColumnsToFit)));
                
                columnMenu.MenuItems.Add (new MenuItem("-"));

                for (int ii = 0; ii < m_columns.Length; ii++)
                {
                    LogColumn c = m_columns[ii];

                    m = new MenuItem (c.Title, 
                        new EventHandler (OnColumnVisibilityClick));
                    m.Checked = c.Visible;
                    m.Tag = ii;
                    columnMenu.MenuItems.Add (m);
                    if (c.Visible)
                    {
                        m = new MenuItem (c.Title, 
                            new EventHandler (OnArrangeBy));
                        m.Tag = ii;
                        arrangeBy.MenuItems.Add (m);
                    }
                }

                arrangeBy.MenuItems.Add (new MenuItem("-"));
                arrangeBy.MenuItems.Add (new MenuItem("Custom...", 
                    new EventHandler (OnCustom)));

                columnMenu.MenuItems.Add (new MenuItem("-"));

                columnMenu.MenuItems.Add (new MenuItem("Export", 
                    new EventHandler (OnExport)));

                columnMenu.Show (this, new Point(x,y));
            }
            else if (button == MouseButtons.Left)
            {
                // Reached only when a caller passes the left button; HeaderControl forwards
                // right-button releases only.
                Sort(selectedColumn, SortOrder.None);
            }
        }

        /// <summary>
        /// A right click on a row records the selected row for OnSelectByError and shows the
        /// select-by-error menu; other buttons get the normal handling.
        /// </summary>
        protected override void OnMouseClick(MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Right)
            {
                HitTest (e.Location);
                m_contextItem = SelectedIndices[0];

                ContextMenu contextMenu = new ContextMenu (
                    new MenuItem []{ selectByError } );
                contextMenu.Show (this, e.Location);
            }
            else
            {
                base.OnMouseClick (e);
            }
        }

        /// <summary>
        /// The dialog receives the shared column array itself; on OK the list is re-sorted with
        /// whatever keys the columns then hold.
        /// </summary>
        void OnCustom (Object sender, EventArgs e)
        {
            SortDialog sortDialog = new SortDialog (m_columns);

            if (sortDialog.ShowDialog (this) == DialogResult.OK)
            {
                BeginUpdate ();
                Sort ();
                EndUpdate();
            }
        }

        /// <summary>
        /// Fits only the header last chosen through OnColumnClick.
        /// </summary>
        void OnSizeColumnToFit(object sender, EventArgs e)
        {
            foreach (ColumnHeader c in Columns)
            {
                LogColumn lc = m_columns[(int)c.Tag];

                if (selectedColumn == lc.Guid)
                {
                    c.AutoResize (ColumnHeaderAutoResizeStyle.ColumnContent);
                    break;
                }
            }
        }

        void OnSizeAllColumnsToFit(object sender, EventArgs e)
        {
            foreach (ColumnHeader c in Columns)
            {
                c.AutoResize (ColumnHeaderAutoResizeStyle.ColumnContent);
            }
        }

        /// <summary>
        /// Both explicit sort entries do nothing when no column was under the cursor.
        /// </summary>
        void OnSortAscending(object sender, EventArgs e)
        {
            if (selectedColumn != null)
            {
                Sort (selectedColumn, SortOrder.Ascending);
            }
        }

        void OnSortDescending(object sender, EventArgs e)
        {
            if (selectedColumn != null)
            {
                Sort (selectedColumn, SortOrder.Descending);
            }
        }

        /// <summary>
        /// The menu check mark reflects the current state, so clicking flips it. Hiding removes
        /// just that header; showing first saves the current on-screen order into m_columns and
        /// then rebuilds the headers.
        /// </summary>
        void OnColumnVisibilityClick(object sender, EventArgs e)
        {
            MenuItem m = sender as MenuItem;

            m_columns[(int)m.Tag].Visible = !m.Checked;
            if (m.Checked)
            {
                foreach (ColumnHeader c in Columns)
                {
                    if ((int)(c.Tag) == (int)(m.Tag))
                    {
                        Columns.Remove (c);
                        break;
                    }
                }

                m.Checked = false;

                Refresh ();
            }
            else
            {
                foreach (ColumnHeader c in Columns)
                {
                    m_columns[(int)c.Tag].DisplayIndex = c.DisplayIndex;
                }
                // The newly shown column is placed last: with three visible columns it gets
                // display index 3 and appears at the right.
                m_columns[(int)m.Tag].DisplayIndex = Columns.Count;
                m.Checked = true;

                SetColumns ();
            }
        }

        /// <summary>
        /// Same toggle sort as clicking the header, chosen from the menu instead.
        /// </summary>
        void OnArrangeBy (object sender, EventArgs e)
        {
            MenuItem m = (MenuItem)sender;
            LogColumn c = m_columns[(int)m.Tag];

            Sort (c.Guid, SortOrder.None);
        }

        void OnExport (object sender, EventArgs e)
        {
            // The export itself is left to ExportLog subscribers.
            ExportLog (this, new EventArgs());
        }

        void onClicked_selectByError(object Sender, EventArgs argv)
        {
            OnSelectByError();
        }
        #endregion

        #region Public Methods
        /**
         @brief Indicates if an item should be displayed or not.
        */
        public bool Display
        {
            get { return m_doDisplay; }
            // Every assignment refreshes, even when the value does not change.
            set 
            {
                m_doDisplay = value;
                DoRefresh();
            }
        }

        public void Clear()
        {
            // Both lists are emptied before the refresh so no row can be fetched against stale
            // data.
            m_allMessages.Clear();
            m_visibleMessages.Clear();
            VirtualListSize = 0;
            DoRefresh();
        }

        /// <summary>
        /// Hides the base method so batch changes also set the suppress flag. The flag is a plain
        /// boolean, so the first EndUpdate clears it whatever m_updateCount holds.
        /// </summary>
        public new void BeginUpdate()
        {
            m_updateCount++;
            base.BeginUpdate();
            m_disableUpdate = true;
        }

        /// <summary>
        /// The refresh runs with m_disableSelection set, so reselecting the remembered item does
        /// not raise SelectionChanged; the base EndUpdate comes last so the control repaints once
        /// with the final rows.
        /// </summary>
        public new void EndUpdate()
        {
            m_updateCount--;
            m_disableUpdate = false;
            m_disableSelection = true;
            DoRefresh();
            m_disableSelection = false;
            base.EndUpdate();
        }

        public string FormatColumnDataForDisplay(AnalyzeLogItem item, 
            string guid, bool useAbsolute)
        {
            // Maps a column id to cell text; index-style values of zero or below show as blank.
            switch(guid)
            {
                case LogColumn.TheAmountID:
                    return X9View.FormatForDisplay(item.Amount, item.IsCanadian);

                case LogColumn.TheBundleID:
                    if (item.BundleIndex <= 0)
                    {
                        return "";
                    }
                    return item.BundleIndex.ToString();
                
                case LogColumn.TheCashLetterID:
                    if (item.CashLetterIndex <= 0)
                    {
                        return "";
                    }
                    return item.CashLetterIndex.ToString();

                case LogColumn.TheLogCodeID:
                {
                    frbCode code = item.Code as frbCode;
                    if (code == null)
                    {
                        return "";
                    }
                    // Error codes are zero-padded to six digits, so 42 shows as "000042".
                    return code.ErrorCode.ToString("D6");
                }

                case LogColumn.TheLogMessageID:
                    return item.FormatForDisplay();

                case LogColumn.TheECEID:
                    return item.ECE;
                
                case LogColumn.TheFieldID:
                    // FieldIndex is shown one-based: 2 displays as "3", while 0 shows blank.
                    if (item.FieldIndex == 0)
                    {
                        return "";
                    }
                    return (item.FieldIndex + 1).ToString();

                case LogColumn.TheItemID:
                    if (item.ItemIndex > 0)
                    {
                        string result = item.ItemIndex.ToString();
                        if (useAbsolute)
                        {
                            // With the absolute option on, item 7 with CBI 123 shows as "7 (123)".
                            result += " (" + item.CBI + ")";
                        }
                        return result;
                    }

                    return "";
                
                case LogColumn.TheRecordID:
                    if (item.RecordIndex <= 0)
                    {
                        return "";
                    }
                    return item.RecordIndex.ToString();
                
                case LogColumn.TheCrecordID:
                    if (item.RecordNumber <= 0)
                    {
                        return "";
                    }
                    return item.RecordNumber.ToString();
                
                // This column always shows blank; the row icon carries the error level.
                case LogColumn.TheErrorNumberID:
                    return "";

                case LogColumn.TheFieldValueID:
                    return item.Field.Text;

                // This column shows the weight as REJ or THR, and blank for any other weight.
                case LogColumn.TheFileOffsetID:
                {
                    FRB_Weight w = item.Weight;
                    if (w == FRB_Weight.REJECT)
                    {
                        return "REJ";
                    }
                    if (w == FRB_Weight.THRESHOLD)
                    {
                        return "THR";
                    }
                    return "";
                        
                }
                // Unknown column ids give an empty cell rather than an error.
                default:
                    return "";
            }
        }    
        #endregion
    }
#endregion

#region class HeaderControl
    /// <summary>
    /// Attaches to the list view's native header window so clicks on the header can be seen before
    /// the list handles them.
    /// </summary>
    class HeaderControl: NativeWindow
    {
        AnalyzeLog analyzeLog;
        const int WM_LBUTTONUP = 0x0202;
        const int WM_RBUTTONUP = 0x0205;
        /// <summary>
        /// List view message that returns the handle of the list's header control.
        /// </summary>
        const int LVM_GETHEADER = 0x101F;

        [System.Runtime.InteropServices.DllImport("User32.dll")]
        static extern IntPtr SendMessage(IntPtr hwnd, int msg, 
            IntPtr wParam, IntPtr lParam);

        /// <summary>
        /// Needs the list's handle, so it may only be created once that handle exists, as
        /// OnCreateControl does.
        /// </summary>
        public HeaderControl(AnalyzeLog lv) 
        {
            // Keep a ref to the ListView.
            analyzeLog = lv;

            // The handle to the header control is returned.
            IntPtr hHeader = SendMessage(lv.Handle,
                LVM_GETHEADER,
                IntPtr.Zero, IntPtr.Zero);

            // Assign handle
            AssignHandle( hHeader );       
        }

        /// <summary>
        /// The header handles every message normally first; only right-button releases are then
        /// forwarded to the list.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            // Handle messages
            switch (m.Msg)
            {
                case WM_RBUTTONUP:
                {
                    int lParam = (int)m.LParam;
                    // The low 16 bits carry x and the next 16 carry y, in header client
                    // coordinates; an lParam of 0x00140064 gives x=100 and y=20.
                    int x = lParam & 0xffff;		// Horizontal position of cursor 
                    int y = lParam >> 16;		// Vertical position of cursor 

                    analyzeLog.OnColumnClick(MouseButtons.Right, x, y);
                    break;
                }
            }
        }
    }
#endregion
}
