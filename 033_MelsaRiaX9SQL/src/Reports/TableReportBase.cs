/*
 * Builds a fixed-width, paginated text report from two SQL queries: optional group header rows
 * loaded into a DataTable, then data rows read one at a time. GenerateReport resets the per-run
 * state, calls the subclass InitReport to register columns, and for each data row decides whether
 * a new group or a new page begins. When one does, it writes the page break, page header, group
 * header and column headers before the row, and it adds integer values to per-group totals. Output
 * goes through Writer, which is either supplied by the caller or a file created in the work folder
 * and moved to the destination folder afterwards. Every line break goes through WriteNewLine,
 * which keeps PageLineCount, the counter that drives page breaks.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using MelsaRia.Tools;
using MelsaRia.X9SQL.Export;

namespace MelsaRia.X9SQL.Reports
{
    /// <summary>
    /// Subclasses supply the report id, the columns (through InitReport), the grouping field and
    /// the two SQL commands, and this base lays everything out. The layout flags all default to
    /// true in the parameterless constructor, and InitReport may change them for the run.
    /// </summary>
    public abstract class TableReportBase : ReportBase
    {
        /// <summary>
        /// Columns printed from the matching group header DataRow, in the order they were added.
        /// They are cleared and refilled through InitReport on each run.
        /// </summary>
        private readonly List<ReportColumn> _groupHeaderColumns = new List<ReportColumn>();
        /// <summary>
        /// Columns in print order, shared by data rows, column headers and the totals line.
        /// </summary>
        private readonly List<ReportColumn> _dataColumns = new List<ReportColumn>();
        /// <summary>
        /// Running sums for the current group, keyed by column and boxed as long. Only TrackTotals
        /// Integer columns are entered. The dictionary is cleared at the start of a run and
        /// whenever a new group starts.
        /// </summary>
        private readonly Dictionary<ReportColumn, object> _columnTotals = new Dictionary<ReportColumn, object>();

        /// <summary>
        /// Last value of the grouping field that was seen. It is null at the start of a run, so the
        /// first row always compares unequal and opens a group.
        /// </summary>
        private object _currentGroupingFieldValue;

        /// <summary>
        /// Filled only when IsGroupingEnabled is set. FindGroupHeader searches it for each new
        /// group.
        /// </summary>
        private DataTable _groupHeaders;

        protected abstract string GetReportId();

        protected abstract void InitReport();

        /// <summary>
        /// Returning null or whitespace turns off group detection, and FindGroupHeader then always
        /// uses the first header row.
        /// </summary>
        protected abstract string GetGroupDiscriminatorField();

        /// <summary>
        /// Called only when IsGroupingEnabled is set. Its result must contain the grouping field
        /// and every group header column field.
        /// </summary>
        protected abstract SqlCommand GetGroupHeadersSqlCommand(SqlConnection connection);

        /// <summary>
        /// A group starts on every change of the grouping field value between consecutive rows, so
        /// rows with the same value that are not adjacent print as separate groups.
        /// </summary>
        protected abstract SqlCommand GetDataSqlCommand(SqlConnection connection);

        /// <summary>
        /// The star and equals rule lines and the no-data message use ReportWidth - 1 characters,
        /// which is 131 with the default of 132.
        /// </summary>
        protected int ReportWidth { get; set; }

        protected bool ShowHeaders { get; set; }

        protected bool IsGroupingEnabled { get; set; }

        protected bool AddSpaceBetweenColumns { get; set; }

        /// <summary>
        /// When false, no row starts a page, so page headers appear only in the no-data case.
        /// WritePageBreak and ForceNewPage then do nothing.
        /// </summary>
        protected bool IsPagingEnabled { get; set; }

        protected bool ShowNoDataLine { get; set; }

        /// <summary>
        /// The default used by the parameterless WriteNewLine: when set, each new line begins with
        /// one space.
        /// </summary>
        protected bool WriteSpaceOnNewLine { get; set; }

        /// <summary>
        /// Incremented as each page starts. A run begins at 0, or at StartExportOnPageNumber - 1,
        /// so the first page gets the requested number.
        /// </summary>
        internal int PageNumber { get; private set; }

        /// <summary>
        /// Incremented by WriteNewLine and reset to 0 when a page starts. A row that arrives once
        /// this reaches MaxLinesPerPage starts a new page.
        /// </summary>
        protected int PageLineCount { get; set; }

        /// <summary>
        /// Set either by the writer constructor or by GenerateReport, which opens a file when it is
        /// null.
        /// </summary>
        protected TextWriter Writer { get; private set; }

        protected ExportOptions ExportOptions { get; private set; }

        /// <summary>
        /// Printed after AS OF in the page header. GenerateReport recomputes it from DaysAgo on
        /// every run.
        /// </summary>
        protected DateTime ReportDate { get; set; }

        /// <summary>
        /// Records whether the current line already begins with the space from WriteNewLine, so
        /// WriteGroupHeader does not add a second one.
        /// </summary>
        protected bool LastNewLineIncludedSpace { get; set; }

        protected IEnumerable<ReportColumn> DataColumns => _dataColumns;

        protected TableReportBase()
        {
            ShowHeaders = true;
            IsGroupingEnabled = true;
            AddSpaceBetweenColumns = true;
            IsPagingEnabled = true;
            ShowNoDataLine = true;
            WriteSpaceOnNewLine = true;
            ReportDate = DateTime.Now;

            ReportWidth = ReportConstants.DefaultReportWidth;
        }

        /// <summary>
        /// When a writer is given, GenerateReport writes to it and neither disposes it nor creates
        /// or moves a file.
        /// </summary>
        protected TableReportBase(TextWriter writer) : this()
        {
            Writer = writer;
        }

        /// <summary>
        /// Removes spaces and dots from the report id, then appends an underscore, the current
        /// local time in yyyyMMdd.HH.mm.ss form and the extension. For example, an id of "AB 1.2"
        /// gives a name starting with "AB12_".
        /// </summary>
        public override string GetReportFilename(ExportOptions exportOptions, string extension)
        {
            return $"{GetReportId().Replace(" ", "").Replace(".", "")}_{DateTime.Now.ToString("yyyyMMdd.HH.mm.ss")}.{extension}";
        }

        /// <summary>
        /// Wraps GenerateReport with DBLogger messages and records the duration read from a
        /// Benchmark created just before the run. Any exception is logged and not thrown again, so
        /// callers never see a failure. If logging the error throws, a second attempt logs that
        /// exception under a generic message.
        /// </summary>
        public void GenerateReportWithLogging(ExportOptions exportOptions)
        {
            var log = new DBLogger("Report");

            try
            {
                log.Subject = GetReportId();
                log.AuditType = EAuditType.Export;
                log.LogInformationMessage($"Generating {GetReportTitle()} for {exportOptions.NowDaysAgo.ToString("MM-dd-yyyy")}. This report runs every day including non-business days.");

                var benchmark = new Benchmark();

                GenerateReport(exportOptions);

                log.Benchmark = benchmark.Duration;

                log.LogInformationMessage("Generated " + GetReportTitle());
            }
            catch (Exception ex)
            {
                try
                {
                    log.LogErrorMessage(ex, "Error generating " + GetReportTitle());
                }
                catch (Exception ex2)
                {
                    log.LogErrorMessage(ex2, "Error generating report");
                }
            }
        }

        public override void GenerateReport(ExportOptions exportOptions, string filename = null)
        {
            ExportOptions = exportOptions;

            // Keeps the current time of day in both branches. For example, DaysAgo 1 gives the
            // same clock time yesterday, and a negative value gives a future date.
            if (exportOptions.DaysAgo == 0)
            {
                ReportDate = DateTime.Now;
            }
            else
            {
                ReportDate = DateTime.Now.AddDays(-1 * exportOptions.DaysAgo);
            }

            // Captured before Writer can be assigned below, so the cleanup code knows whether this
            // method owns the writer.
            var passedInWriter = Writer != null;

            var sourcePath = exportOptions.WorkFolder;

            string destinationPath;
            // With no destination folder, destination equals source and the file is not moved.
            if (!string.IsNullOrWhiteSpace(exportOptions.ExportDestinationFolder))
            {
                destinationPath = exportOptions.ExportDestinationFolder;
            }
            else
            {
                destinationPath = sourcePath;
            }

            if (string.IsNullOrWhiteSpace(filename))
            {
                filename = GetReportFilename(exportOptions, "txt");
            }

            // The file is always written in the work folder first, whatever the destination.
            var filePath = Path.Combine(sourcePath, filename);

            PageLineCount = 0;
            PageNumber = 0;

            // Starting at a later page makes the current page look full, so the first row starts a
            // page. For example, with StartExportOnPageNumber 5 and MaxLinesPerPage 60, the
            // counters become 60 and 4, the first row bumps PageNumber to 5, and a page break
            // precedes that header.
            if (ExportOptions.StartExportOnPageNumber > 0)
            {
                PageLineCount = ExportOptions.MaxLinesPerPage;
                PageNumber = ExportOptions.StartExportOnPageNumber - 1;
            }
            // Per-run state is reset before InitReport so that running the same instance again
            // neither doubles the column lists nor carries totals or group values forward.
            _currentGroupingFieldValue = null;
            _columnTotals.Clear();

            _groupHeaderColumns.Clear();
            _dataColumns.Clear();
            InitReport();

            // These options are passed to each ExecuteReaderWithRetry call and to HandleException,
            // with a 3000 ms wait between retries and the report id as the log subject.
            var options = DbCommon.GetOptions(X9Settings.ConnectionString);
            options.WaitBetweenRetriesMs = 3000;
            options.Log.Subject = GetReportId();
            options.Log.AuditType = EAuditType.Export;

            try
            {
                if (!passedInWriter)
                {
                    Writer = File.CreateText(filePath);
                }

                using (var connection = new SqlConnection(options.ConnectionString))
                {
                    connection.Open();

                    // The header query is read completely and its reader closed before the data
                    // command runs on the same connection. Later header lookups then search the
                    // DataTable in memory.
                    if (IsGroupingEnabled)
                    {
                        using (var command = GetGroupHeadersSqlCommand(connection))
                        {
                            // Both commands receive the same optional @StartDate and @EndDate
                            // parameters.
                            AddDateParameters(exportOptions, command);

                            _groupHeaders = new DataTable();

                            using (var rdr = command.ExecuteReaderWithRetry(options))
                            {
                                _groupHeaders.Load(rdr);
                            }
                        }
                    }

                    using (var command = GetDataSqlCommand(connection))
                    {
                        AddDateParameters(exportOptions, command);

                        using (var rdr = command.ExecuteReaderWithRetry(options))
                        {
                            // With no data rows, one page is still produced: a page break first
                            // when starting at a later page, then the page header, then the
                            // no-data message left-aligned in ReportWidth - 1 characters.
                            if (!rdr.HasRows)
                            {
                                PageNumber++;

                                if (ShowHeaders)
                                {
                                    if (ExportOptions.StartExportOnPageNumber > 0)
                                    {
                                        WritePageBreak();
                                    }

                                    WritePageHeader();
                                }
                                if (ShowNoDataLine)
                                {
                                    const ReportColumnAlignment alignment = ReportColumnAlignment.Left;
                                    const bool wrapText = false;
                                    const int wrapPosition = 0;

                                    WriteString(GetNoDataMessage(), ReportWidth - 1, ' ', alignment, wrapText, wrapPosition);
                                    WriteNewLine();
                                }
                            }
                            else
                            {
                                var isFirstDataRow = true;

                                while (rdr.Read())
                                {
                                    // IsNewGroup has side effects: it calls OnGroupCompleted and
                                    // stores the new value. It must therefore run exactly once per
                                    // row, before anything for that row is written.
                                    var isNewGroup = IsGroupingEnabled && IsNewGroup(rdr);

                                    // A page starts when the current one is full or on the very
                                    // first row of a run beginning at page 0. The check happens
                                    // only before a row, so headers and wrapped lines written with
                                    // that row can take a page past MaxLinesPerPage.
                                    var isFirstRowOfNewPage = IsPagingEnabled &&
                                                              (PageLineCount >= ExportOptions.MaxLinesPerPage ||
                                                               (PageNumber == 0 && PageLineCount == 0));

                                    if (isNewGroup || isFirstRowOfNewPage)
                                    {
                                        if (isNewGroup)
                                        {
                                            // Closes the previous group with its totals. This is
                                            // skipped on the first data row and when no line has
                                            // yet been counted on the current page.
                                            if (PageLineCount > 0 && !isFirstDataRow)
                                            {
                                                WriteColumnTotals();
                                            }

                                            // Totals are cleared on every new group, including the
                                            // first row, where nothing was written.
                                            _columnTotals.Clear();

                                            // A blank line separates groups. It is skipped for the
                                            // first row of a run starting at page 0, where both
                                            // counters are still 0.
                                            if (PageLineCount > 0 || PageNumber > 1)
                                            {
                                                WriteNewLine();
                                            }
                                        }

                                        // Page counting restarts here, and the page break only
                                        // comes before the second and later pages.
                                        if (isFirstRowOfNewPage)
                                        {
                                            PageLineCount = 0;
                                            PageNumber++;

                                            if (PageNumber > 1)
                                            {
                                                WritePageBreak();
                                            }

                                            if (ShowHeaders)
                                            {
                                                WritePageHeader();
                                            }
                                        }

                                        // The block runs when either a group or a page starts, so
                                        // the group header and column headers repeat at the top of
                                        // every page, even in the middle of a group.
                                        if (ShowHeaders && IsGroupingEnabled)
                                        {
                                            WriteGroupHeader(FindGroupHeader(_groupHeaders, rdr), isFirstRowOfNewPage);
                                        }

                                        if (ShowHeaders)
                                        {
                                            WriteColumnHeaders();
                                        }
                                    }

                                    WriteDataRow(rdr);

                                    UpdateColumnTotals(rdr);

                                    isFirstDataRow = false;
                                }

                                // Closes the last group. WriteColumnTotals writes nothing when no
                                // column tracks totals. The null second argument tells
                                // OnGroupCompleted that no group follows.
                                WriteColumnTotals();

                                OnGroupCompleted(_currentGroupingFieldValue, null);
                            }
                        }
                    }
                }

                // The owned writer is closed before the move so that the whole file is flushed and
                // released.
                if (!passedInWriter)
                {
                    Writer.Dispose();
                    Writer = null;
                }

                // A plain string comparison decides the move, so two spellings of the same folder
                // still cause a move call.
                if (!passedInWriter && sourcePath != destinationPath)
                {
                    axFile.MoveFile(filePath, destinationPath, X9Settings.CompleteFileSleepMs, X9Settings.CompleteFileTries,
                        X9Settings.CompleteFileConfirmSleepMs, X9Settings.CompleteFileConfirmTries);
                }
            }
            catch (Exception ex)
            {
                // HandleException logs the error and throws it again as an X9Exception. The
                // finally block still closes a writer this method opened.
                DbCommon.HandleException(ex, options, "");
            }
            finally
            {
                // Reached after an exception from HandleException or from the move. Resetting
                // Writer to null makes the next run open a new file.
                if (!passedInWriter && Writer != null)
                {
                    Writer.Dispose();
                    Writer = null;
                }
            }
        }

        /// <summary>
        /// Text centered above the tracked-total columns. The default null makes WriteString fill
        /// that span with spaces.
        /// </summary>
        protected virtual string GetGroupHeaderTotalsHeaderText()
        {
            return null;
        }

        /// <summary>
        /// Called from IsNewGroup before the stored value changes, with null as the old value for
        /// the first group. It is called again after the last row, with null as the new value.
        /// </summary>
        protected virtual void OnGroupCompleted(object oldGroupingFieldValue, object newGroupingFieldValue)
        {
        }

        protected virtual string GetNoDataMessage()
        {
            return "No data found for report.";
        }

        /// <summary>
        /// Meant to be called from InitReport. The returned column lets the caller set further
        /// properties, and the order of calls is the print order.
        /// </summary>
        protected ReportColumn AddGroupHeaderColumn(string headerText, string fieldName, ReportColumnDataType dataType, int width)
        {
            var col = new ReportColumn(headerText, fieldName, dataType, width);

            _groupHeaderColumns.Add(col);

            return col;
        }

        /// <summary>
        /// Meant to be called from InitReport. The returned column lets the caller set further
        /// properties, and the order of calls is the print order.
        /// </summary>
        protected ReportColumn AddDataColumn(string headerText, string fieldName, ReportColumnDataType dataType, int width)
        {
            var col = new ReportColumn(headerText, fieldName, dataType, width);

            _dataColumns.Add(col);

            return col;
        }

        /// <summary>
        /// Each parameter is added only when the matching option has a value. A command that refers
        /// to an unset one gets no parameter for it.
        /// </summary>
        private void AddDateParameters(ExportOptions exportOptions, SqlCommand command)
        {
            if (exportOptions.StartDate.HasValue)
            {
                command.Parameters.Add(SqlParameterEx.CreateAsDateTime("@StartDate", exportOptions.StartDate));
            }
            if (exportOptions.EndDate.HasValue)
            {
                command.Parameters.Add(SqlParameterEx.CreateAsDateTime("@EndDate", exportOptions.EndDate));
            }
        }

        /// <summary>
        /// Uses object.Equals on boxed values, so 5 equals 5 only when both are boxed as the same
        /// type. Consecutive DBNull values form one group, and the first row always differs from
        /// the initial null.
        /// </summary>
        private bool IsNewGroup(IDataReader reader)
        {
            if (!IsGroupingEnabled)
            {
                return false;
            }

            var groupingDataField = GetGroupDiscriminatorField();

            if (string.IsNullOrWhiteSpace(groupingDataField))
            {
                return false;
            }

            var newGroupingFieldValue = reader[groupingDataField];

            if (!newGroupingFieldValue.Equals(_currentGroupingFieldValue))
            {
                OnGroupCompleted(_currentGroupingFieldValue, newGroupingFieldValue);

                _currentGroupingFieldValue = newGroupingFieldValue;

                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns the first header row whose grouping field equals the current data row's value,
        /// so the header query and data query must return that field as the same type. An empty
        /// table or a missing match throws, and the exception is wrapped with the field name and
        /// value.
        /// </summary>
        private DataRow FindGroupHeader(DataTable headers, IDataReader currentDataRowReader)
        {
            string groupingField = null;
            try
            {
                groupingField = GetGroupDiscriminatorField();

                if (string.IsNullOrWhiteSpace(groupingField))
                {
                    return headers.Rows[0];
                }

                return headers.Rows.Cast<DataRow>().First(dr => dr[groupingField].Equals(currentDataRowReader[groupingField]));
            }
            catch (Exception ex)
            {
                // Shows "n/a" when the grouping field could not be read before the failure.
                throw new Exception($"Error finding group header ({groupingField} = {(groupingField != null ? currentDataRowReader[groupingField] : "n/a")}) in report.", ex);
            }
        }

        /// <summary>
        /// Only TrackTotals Integer columns are summed, and null or DBNull values are skipped. The
        /// unboxing cast requires an Int32 field, and sums are kept as long, so for example
        /// 2,000,000,000 twice gives 4,000,000,000 without overflow.
        /// </summary>
        private void UpdateColumnTotals(IDataReader reader)
        {
            foreach (var col in _dataColumns)
            {
                if (!col.TrackTotals)
                {
                    continue;
                }

                if (col.DataType != ReportColumnDataType.Integer)
                {
                    continue;
                }

                var val = reader[col.FieldName];

                if (val == null)
                {
                    continue;
                }

                if (val == DBNull.Value)
                {
                    continue;
                }

                var val2 = (int)val;

                if (!_columnTotals.ContainsKey(col))
                {
                    _columnTotals[col] = Convert.ToInt64(val2);
                }
                else
                {
                    var total = (long)_columnTotals[col];

                    total += Convert.ToInt64(val2);

                    _columnTotals[col] = total;
                }
            }
        }

        /// <summary>
        /// Marks the page as full, so the next row in GenerateReport starts a new page. A forced
        /// number n sets PageNumber to n - 1, so that page prints as PAGE n. It reads
        /// ExportOptions, so it only works during or after GenerateReport.
        /// </summary>
        protected void ForceNewPage(int? forcedPageNumber = null)
        {
            if (!IsPagingEnabled)
            {
                return;
            }

            PageLineCount = ExportOptions.MaxLinesPerPage;

            if (forcedPageNumber != null)
            {
                PageNumber = (int)forcedPageNumber - 1;
            }
        }

        /// <summary>
        /// Writes three fixed-position lines plus a blank line, and all four count toward
        /// PageLineCount. The first two end with WriteNewLine(false), so the following line starts
        /// without a leading space.
        /// </summary>
        protected virtual void WritePageHeader()
        {
            if (!ShowHeaders)
            {
                return;
            }

            var firstLine = "1" + new string(' ', 8);

            firstLine += "AS OF " + ReportDate.ToString("MM/dd/yy");

            // Pads to column 44. "1", eight spaces, "AS OF " and the eight-character date take 23
            // characters, so 21 spaces follow. A negative count, from a longer prefix or a
            // ReportHeader over 71 characters before column 115, makes the string constructor
            // throw.
            firstLine += new string(' ', 44 - firstLine.Length);

            firstLine += X9Settings.ReportHeader;

            firstLine += new string(' ', 115 - firstLine.Length);

            firstLine += DateTime.Now.ToString("MM/dd/yyyy");

            Writer.Write(firstLine);

            WriteNewLine(false);

            var secondLine = new string(' ', 9);

            secondLine += "REPORT NO.";

            secondLine += new string(' ', 115 - secondLine.Length);

            secondLine += DateTime.Now.ToString("HH:mm:ss");

            Writer.Write(secondLine);

            WriteNewLine(false);

            // The report id starts at column 9 and is padded to 24, which allows 15 characters.
            // The title is then centered in 82 characters: a 20-character title gets 31 spaces in
            // front.
            var thirdLine = new string(' ', 9);

            thirdLine += GetReportId();

            thirdLine += new string(' ', 24 - thirdLine.Length);

            thirdLine += new string(' ', (82 - GetReportTitle().Length) / 2);

            thirdLine += GetReportTitle();

            thirdLine += new string(' ', 115 - thirdLine.Length);

            thirdLine += "PAGE " + PageNumber;

            Writer.Write(thirdLine);

            WriteNewLine();

            WriteNewLine();
        }

        /// <summary>
        /// Each column writes its HeaderText and separator, then the value in Width -
        /// HeaderText.Length - 2 characters. For example, width 30 with header "BANK" leaves 24.
        /// All columns share one line, and currency values here are never masked by MaxAmount.
        /// </summary>
        protected virtual void WriteGroupHeader(DataRow header, bool onPageBreak)
        {
            if (!ShowHeaders || !IsGroupingEnabled)
            {
                return;
            }
            if (WriteSpaceOnNewLine && !LastNewLineIncludedSpace)
            {
                Writer.Write(' ');
                LastNewLineIncludedSpace = true;
            }
            foreach (var col in _groupHeaderColumns)
            {
                var obj = SanitizeField(col.FieldName, header[col.FieldName]);
                Writer.Write(col.HeaderText + col.GroupHeaderSeparator);
                var width = col.Width - col.HeaderText.Length - 2;
                switch (col.DataType)
                {
                    case ReportColumnDataType.String:
                        WriteString(obj, width, col.FillCharacter, col.Alignment);
                        break;
                    case ReportColumnDataType.Currency:
                        WriteCurrency(obj, false, width, col.FillCharacter, col.Alignment, col.FormatString, col.BlankIfZero);
                        break;
                    case ReportColumnDataType.Integer:
                        WriteInteger(obj, width, col.FillCharacter, col.Alignment, col.FormatString);
                        break;
                    case ReportColumnDataType.Boolean:
                        WriteBoolean(obj, width, col.FillCharacter, col.Alignment, col.FormatString);
                        break;
                    case ReportColumnDataType.Date:
                    case ReportColumnDataType.Time:
                        WriteDate(obj, width, col.FillCharacter, col.Alignment, col.FormatString);
                        break;
                    case ReportColumnDataType.TimeSpan:
                        WriteTimeSpan(obj, width, col.FillCharacter, col.Alignment, col.FormatString);
                        break;
                    default:
                        throw new NotImplementedException("Unknown column type.");
                }
                if (AddSpaceBetweenColumns)
                {
                    Writer.Write(' ');
                }
            }
            WriteNewLine();
        }

        /// <summary>
        /// Writes a star rule, an optional banner over the tracked-total columns, as many header
        /// text rows as the tallest column needs (shorter columns are blank on extra rows), then a
        /// closing star rule.
        /// </summary>
        protected virtual void WriteColumnHeaders()
        {
            if (!ShowHeaders)
            {
                return;
            }

            if (!_dataColumns.Any())
            {
                return;
            }

            try
            {
                Writer.Write(new string('*', ReportWidth - 1));
                WriteNewLine();

                var columnSpacer = AddSpaceBetweenColumns ? 1 : 0;

                if (_dataColumns.Any(c => c.TrackTotals))
                {
                    // The banner starts after the combined width of all untracked columns,
                    // wherever they sit. For example, widths 10, 8 and 8 with the last two tracked
                    // and one-space gaps give an 11-character indent and a 17-character span (29 -
                    // 11 - 1), underlined by "+", 15 dashes and "+".
                    var groupHeaderColumnsWidth = _dataColumns.Where(c => !c.TrackTotals).Sum(c => c.Width + columnSpacer);

                    var groupHeaderColumnsTrackedWidth = _dataColumns.Sum(c => c.Width + columnSpacer) -
                                                         groupHeaderColumnsWidth - columnSpacer;

                    Writer.Write(new string(' ', groupHeaderColumnsWidth));

                    WriteString(GetGroupHeaderTotalsHeaderText(), groupHeaderColumnsTrackedWidth, ' ', ReportColumnAlignment.Center);

                    WriteNewLine();

                    Writer.Write(new string(' ', groupHeaderColumnsWidth));

                    Writer.Write('+');
                    Writer.Write(new string('-', groupHeaderColumnsTrackedWidth - 2));
                    Writer.Write('+');

                    WriteNewLine();
                }

                var numHeaderRows = _dataColumns.Max(c => c.HeaderTextRows.Length);

                for (var i = 0; i < numHeaderRows; i++)
                {
                    foreach (var col in _dataColumns)
                    {
                        if (col.HeaderTextRows.Length > i)
                        {
                            WriteString(col.HeaderTextRows[i], col.Width, col.FillCharacter, col.Alignment);
                        }
                        else
                        {
                            Writer.Write(new string(' ', col.Width));
                        }

                        if (AddSpaceBetweenColumns)
                        {
                            Writer.Write(' ');
                        }
                    }

                    WriteNewLine();
                }

                Writer.Write(new string('*', ReportWidth - 1));
                WriteNewLine();
            }
            catch (Exception ex)
            {
                throw new Exception("Error writing column headers", ex);
            }
        }

        protected virtual void WriteDataRow(IDataReader reader)
        {
            WriteDataRow(reader, _dataColumns);
        }

        /// <summary>
        /// Only a String column that is the last column of _dataColumns wraps. Its continuation
        /// lines are indented by the widths of all earlier columns plus one each, so widths 10, 8
        /// and 30 give an indent of 20. Currency values above MaxAmount print as the overflow mask.
        /// </summary>
        protected virtual void WriteDataRow(IDataReader reader, List<ReportColumn> cols)
        {
            try
            {
                if (cols.Count == 0)
                {
                    return;
                }

                foreach (var col in cols)
                {
                    var obj = SanitizeField(col.FieldName, reader[col.FieldName]);

                    switch (col.DataType)
                    {
                        case ReportColumnDataType.String:
                            WriteString(obj, col.Width, col.FillCharacter, col.Alignment, col.WrapText && col == _dataColumns.Last(), _dataColumns.Take(_dataColumns.Count - 1).Sum(c => c.Width + 1));
                            break;
                        case ReportColumnDataType.Currency:
                            WriteCurrency(obj, true, col.Width, col.FillCharacter, col.Alignment, col.FormatString, col.BlankIfZero);
                            break;
                        case ReportColumnDataType.Integer:
                            WriteInteger(obj, col.Width, col.FillCharacter, col.Alignment, col.FormatString);
                            break;
                        case ReportColumnDataType.Boolean:
                            WriteBoolean(obj, col.Width, col.FillCharacter, col.Alignment, col.FormatString);
                            break;
                        case ReportColumnDataType.Date:
                        case ReportColumnDataType.Time:
                            WriteDate(obj, col.Width, col.FillCharacter, col.Alignment, col.FormatString);
                            break;
                        case ReportColumnDataType.TimeSpan:
                            WriteTimeSpan(obj, col.Width, col.FillCharacter, col.Alignment, col.FormatString);
                            break;
                        default:
                            throw new NotImplementedException("Unknown column type.");
                    }

                    if (AddSpaceBetweenColumns)
                    {
                        Writer.Write(' ');
                    }
                }

                WriteNewLine();
            }
            catch (Exception ex)
            {
                throw new Exception("Error writing data row", ex);
            }
        }

        /// <summary>
        /// The first column always shows "Totals", so a total is never printed for a tracked first
        /// column. Untracked columns print as fill, and a tracked column with no summed value
        /// prints 0. A tracked non-integer column throws, and the error is wrapped.
        /// </summary>
        protected virtual void WriteColumnTotals()
        {
            try
            {
                if (!_dataColumns.Any(c => c.TrackTotals))
                {
                    return;
                }

                var isFirstColumn = true;

                Writer.Write(new string('=', ReportWidth - 1));

                WriteNewLine();

                foreach (var col in _dataColumns)
                {
                    if (isFirstColumn)
                    {
                        WriteString("Totals", col.Width, col.FillCharacter, col.Alignment);

                        isFirstColumn = false;
                    }
                    else if (!col.TrackTotals)
                    {
                        WriteString(null, col.Width, col.FillCharacter, col.Alignment);
                    }
                    else if (col.DataType == ReportColumnDataType.Integer)
                    {
                        if (!_columnTotals.ContainsKey(col))
                        {
                            WriteInteger(0, col.Width, col.FillCharacter, col.Alignment, col.FormatString);
                        }
                        else
                        {
                            WriteInteger(_columnTotals[col], col.Width, col.FillCharacter, col.Alignment, col.FormatString);
                        }
                    }
                    else
                    {
                        throw new NotImplementedException("Column totals currently only support integer values.");
                    }

                    if (AddSpaceBetweenColumns)
                    {
                        Writer.Write(' ');
                    }
                }

                WriteNewLine();
            }
            catch (Exception ex)
            {
                throw new Exception("Error writing column totals", ex);
            }
        }

        /// <summary>
        /// Null, DBNull or whitespace prints as width fill characters, and other values are
        /// trimmed. Longer text either wraps, when asked, or is cut to width - 3 characters plus
        /// "...": width 8 and "ABCDEFGHIJ" give "ABCDE...". Shorter text is padded by alignment.
        /// </summary>
        protected virtual void WriteString(object obj, int width, char fillCharacter, ReportColumnAlignment alignment, bool wrapText = false, int wrapPosition = 0)
        {
            var str = obj != null && obj != DBNull.Value ? obj.ToString().Trim() : null;

            if (string.IsNullOrWhiteSpace(str))
            {
                str = new string(fillCharacter, width);
            }
            else
            {
                // Wrapping writes width-sized chunks, each followed by a new line and wrapPosition
                // fill characters. The last chunk is not padded. For example, width 5 and
                // "ABCDEFGHIJKL" print "ABCDE", "FGHIJ" and "KL" on three lines.
                if (str.Length > width & wrapText)
                {
                    while (str.Length > 0)
                    {
                        Writer.Write(str.Substring(0, width <= str.Length ? width : str.Length));

                        if (str.Length > width)
                        {
                            str = str.Substring(width);

                            WriteNewLine();

                            Writer.Write(new string(fillCharacter, wrapPosition));
                        }
                        else
                        {
                            str = string.Empty;
                        }
                    }

                    return;
                }

                if (str.Length > width)
                {
                    str = str.Substring(0, width - 3) + "...";
                }
                else if (str.Length <= width)
                {
                    if (alignment == ReportColumnAlignment.Left)
                    {
                        str += new string(fillCharacter, width - str.Length);
                    }
                    else if (alignment == ReportColumnAlignment.Right)
                    {
                        str = new string(fillCharacter, width - str.Length) + str;
                    }
                    else if (alignment == ReportColumnAlignment.Center)
                    {
                        // Odd padding puts the extra fill on the right: width 10 and 3 characters
                        // give 3 before and 4 after.
                        var amountToAppend1 = (width - str.Length) / 2;
                        var amountToAppend2 = width - amountToAppend1 - str.Length;
                        str = new string(fillCharacter, amountToAppend1) + str + new string(fillCharacter, amountToAppend2);
                    }
                    else
                    {
                        throw new NotImplementedException("Unknown column alignment.");
                    }
                }
            }

            Writer.Write(str);
        }

        /// <summary>
        /// The value must be a boxed decimal. Only amounts above MaxAmount are masked, and only
        /// when limitByMaxAmount is set, so negative amounts always print formatted.
        /// </summary>
        protected virtual void WriteCurrency(object obj, bool limitByMaxAmount, int width, char fillCharacter, ReportColumnAlignment alignment, string formatString, bool blankIfZero = false)
        {
            if (obj == null || obj == DBNull.Value)
            {
                WriteString(null, width, fillCharacter, alignment);
                return;
            }

            var amount = (decimal)obj;

            if (amount == 0 && blankIfZero)
            {
                WriteString(null, width, fillCharacter, alignment);
                return;
            }

            if (limitByMaxAmount &&
                amount > ReportConstants.MaxAmount)
            {
                WriteString(ReportConstants.AmountOverflowDisplay, width, fillCharacter, alignment);
            }
            else
            {
                WriteString(amount.ToString(formatString), width, fillCharacter, alignment);
            }
        }

        protected virtual void WriteInteger(object obj, int width, char fillCharacter, ReportColumnAlignment alignment, string formatString)
        {
            if (obj == null || obj == DBNull.Value)
            {
                WriteString(null, width, fillCharacter, alignment);
                return;
            }

            // Convert.ToInt64 accepts any numeric type, unlike the Int32 cast in
            // UpdateColumnTotals. The long totals and the literal 0 both pass through here.
            var num = Convert.ToInt64(obj);

            WriteString(num.ToString(formatString), width, fillCharacter, alignment);
        }

        protected virtual void WriteBoolean(object obj, int width, char fillCharacter, ReportColumnAlignment alignment, string formatString)
        {
            if (obj == null || obj == DBNull.Value)
            {
                WriteString(null, width, fillCharacter, alignment);
                return;
            }

            // Prints 1 or 0 through WriteInteger, so a section format picks the text. With
            // "YES;0;NO", true prints YES and false prints NO, because the third section applies
            // to zero.
            var num = Convert.ToBoolean(obj) ? 1 : 0;

            WriteInteger(num, width, fillCharacter, alignment, formatString);
        }

        protected virtual void WriteDate(object obj, int width, char fillCharacter, ReportColumnAlignment alignment, string formatString)
        {
            if (obj == null || obj == DBNull.Value)
            {
                WriteString(null, width, fillCharacter, alignment);
                return;
            }

            // Date and Time columns both come here, and only the format string tells them apart.
            var date = (DateTime)obj;

            WriteString(date.ToString(formatString), width, fillCharacter, alignment);
        }

        protected virtual void WriteTimeSpan(object obj, int width, char fillCharacter, ReportColumnAlignment alignment, string formatString)
        {
            if (obj == null || obj == DBNull.Value)
            {
                WriteString(null, width, fillCharacter, alignment);
                return;
            }

            // The value must be a boxed int of seconds. Every "th" in the format becomes the
            // quoted whole number of hours, so totals over 24 hours still show: 93,780 seconds
            // with @"th\:mm" prints "26:03".
            var ts = TimeSpan.FromSeconds((int)obj);

            formatString = formatString.Replace("th", "'" + ((long)ts.TotalHours) + "'");

            WriteString(ts.ToString(formatString), width, fillCharacter, alignment);
        }

        /// <summary>
        /// Every line break made through here counts toward PageLineCount. The flag is recorded so
        /// WriteGroupHeader knows whether the line already starts with a space.
        /// </summary>
        protected virtual void WriteNewLine(bool writeSpaceOnNewLine)
        {
            Writer.WriteLine();
            PageLineCount++;
            if (writeSpaceOnNewLine)
            {
                Writer.Write(' ');
            }
            LastNewLineIncludedSpace = writeSpaceOnNewLine;
        }

        protected virtual void WriteNewLine()
        {
            WriteNewLine(WriteSpaceOnNewLine);
        }

        /// <summary>
        /// Writes four line breaks with a single space on each of the three lines between them, and
        /// none of them are counted in PageLineCount. The line after the break starts without a
        /// space, which the flag records.
        /// </summary>
        protected virtual void WritePageBreak()
        {
            if (!IsPagingEnabled)
            {
                return;
            }

            Writer.WriteLine();
            Writer.Write(' ');

            Writer.WriteLine();
            Writer.Write(' ');

            Writer.WriteLine();
            Writer.Write(' ');

            Writer.WriteLine();

            LastNewLineIncludedSpace = false;
        }
    }

    /// <summary>
    /// Shared layout limits and format strings. The amounts in data rows that exceed MaxAmount
    /// print as AmountOverflowDisplay.
    /// </summary>
    internal static class ReportConstants
    {
        public const int DefaultReportWidth = 132;
        public const decimal MaxAmount = 99999999.99M;
        public const string AmountOverflowDisplay = "$**,***,***.**";
        public const string DefaultDateFormat = "MM/dd/yyyy";
        public const string DefaultTimeFormat = "HH:mm";
        /// <summary>
        /// WriteTimeSpan replaces the th token with the total hours before formatting.
        /// </summary>
        public const string DefaultTimeSpanFormat = @"th\:mm";
        public const string DefaultCurrencyFormat = "C";
        public const string DefaultIntegerFormat = "N0";
        public const string DefaultBooleanFormat = "YES;0;NO";
    }
}
