/*
 * Writes a plain-text report of imported items to a file whose extension is forced to .csv. The
 * constructor checks the path, creates the directory, and builds a three-line title block with the
 * title, the current time in the chosen zone, and the source path. WriteItems overwrites the file
 * with the title, a header row, and an underline, then writes one padded detail line plus an
 * underline per item. If any item fails to format, the error is logged and rethrown, which stops
 * the report.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using ElroRia.Data.Models;
using MelsaRia.Tools.Extensions;

namespace ElroRia.Data.Imports
{
    /// <summary>
    /// Each instance writes to one fixed output path, and every WriteItems call recreates that file
    /// from scratch.
    /// </summary>
    public class ImportDataWriter
    {
        public const string CustomReferenceColumn = "Reference Number";
        public const string CheckNumberColumn = "Check Number";
        public const string CheckAmountColumn = "Check Amount";
        private string _title = "Imported Items Report";
        private TimeZoneInfo _displayTimeZone = TimeZoneInfo.Local;

        public const string FileExtension = ".csv";
        private string _outputPath;
        private Logger _logger;
        public string OutputFilenameWithPath { get; private set; }
        /// <summary>
        /// Left-aligns each value in a 20-character field; longer values are not truncated, so they
        /// push the later columns to the right.
        /// </summary>
        private const string LineFormat = "{0, -20}";
        private const string ColumnSeparator = " | ";
        private const char RowSeparator = '_';
        /// <summary>
        /// Separator rows are 70 underscores wide, which is wider than the 60 characters of the
        /// three padded columns.
        /// </summary>
        private const int LineSizeInCharacters = 70;

        public ImportDataWriter(string filenameWithPath, string title, TimeZoneInfo displayTimeZone)
        {
            // Rejects null, empty and whitespace-only paths before any file system call.
            if (string.IsNullOrWhiteSpace(filenameWithPath))
            {
                throw new ArgumentNullException(nameof(filenameWithPath), "The output csv file name with path must be specified.");
            }
            // A bare file name such as "items.txt" has no directory part and is rejected below;
            // "C:\out\items.txt" gives "C:\out".
            _outputPath = Path.GetDirectoryName(filenameWithPath);
            if (string.IsNullOrWhiteSpace(_outputPath))
            {
                throw new ArgumentException("The file name must include the path.");
            }

            // "C:\out\items.txt" becomes "C:\out\items.csv"; the title still shows the path as it
            // was passed in.
            OutputFilenameWithPath = Path.ChangeExtension(filenameWithPath, FileExtension);

            if (!Directory.Exists(_outputPath))
            {
                Directory.CreateDirectory(_outputPath);
            }

            _displayTimeZone = displayTimeZone;
            _logger = new Logger();
            // Builds a title block such as "Imported Items Report", then "Date: 03/14/2024 09:05",
            // then "Import File: C:\out\items.txt", using the given time zone rather than the
            // server clock.
            _title = $"{title}{Environment.NewLine}Date: {DateTimeEx.NowInTimeZone(_displayTimeZone).ToString("MM/dd/yyyy HH:mm")}{Environment.NewLine}Import File: {filenameWithPath}";
        }

        public int WriteItems(List<Item> items)
        {
            int count = 0;
            // FileMode.Create overwrites any existing file, and ASCII encoding writes any
            // non-ASCII character as '?'.
            using (var stream = new StreamWriter(new FileStream(OutputFilenameWithPath, FileMode.Create, FileAccess.ReadWrite), Encoding.ASCII))
            {
                stream.WriteLine(_title);
                stream.WriteLine();
                stream.WriteLine(FileHeader());
                stream.WriteLine(string.Empty.PadLeft(LineSizeInCharacters, RowSeparator));
                stream.WriteLine();

                // items must not be null.
                foreach (Item item in items)
                {
                    try
                    {
                        // Uses Write rather than WriteLine because ItemDetailLine already ends
                        // with line breaks.
                        stream.Write(ItemDetailLine(item));
                        count++;
                    }
                    catch (Exception ex)
                    {
                        string msg = $"Cannot write item data to text file {OutputFilenameWithPath} for item with seq# {item.Sequence.ToStringOrEmpty()}. Review and correct item and rebuild file. (Error: {ex.Message}.)";
                        _logger.LogErrorMessage(ex, item.Id, AuditType.PostingFile, msg);
                        // Rethrowing ends the report partway through; disposing the writer leaves
                        // the lines already written in the file.
                        throw new Exception(msg);
                    }
                }
                // With an empty list the file still gets the title and header, followed by this
                // notice.
                if (items.Count == 0)
                {
                    stream.WriteLine("There are no items to report.");
                }
            }

            // Equals items.Count whenever the method returns normally.
            return count;
        }

        /// <summary>
        /// Returns the header without a line break; the caller's WriteLine supplies it.
        /// </summary>
        private string FileHeader()
        {
            var header = new StringBuilder();
            header.AppendFormat(LineFormat, CustomReferenceColumn);
            header.AppendFormat(LineFormat, CheckNumberColumn);
            header.AppendFormat(LineFormat, CheckAmountColumn.ToCurrency());
            return header.ToString();
        }
        private string ItemDetailLine(Item check)
        {
            var line = new StringBuilder();
            // A null item produces only a separator row and still counts as written.
            if (check != null)
            {
                line.AppendFormat(LineFormat, check.CustomReference.ToStringOrEmpty());
                line.AppendFormat(LineFormat, check.CheckNumber.ToStringOrEmpty());
                string strAmt = check.Amount.ToMoney("0", true);
                line.AppendFormat(LineFormat, strAmt);
                line.AppendLine();
                line.AppendLine(string.Empty.PadLeft(LineSizeInCharacters, RowSeparator));
            }
            else
            {
                line.AppendLine(string.Empty.PadLeft(LineSizeInCharacters, RowSeparator));
            }

            return line.ToString();
        }
    }
}
