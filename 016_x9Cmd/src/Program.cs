/*
 * Command-line front end for x9View. Main parses dash or slash options into a keyed parameter
 * dictionary, prints usage for -h, and otherwise loads the source through Open, which parses it
 * when needed and can write an analysis log. Main then may apply a selection rule, convert to a
 * target standard and call Save. State passes between these steps through static fields: Open sets
 * m_file, mySettings and the collected log items, and later steps read them, so Open must succeed
 * first. FormatColumnDataForDisplay and FormatForDisplay turn log items and field values into CSV
 * cell text.
 */
using System;
using System.Globalization;
using System.IO;
using System.Collections.Generic;
using System.Threading;

using x9View;
using x9View.Fields;

namespace x9Cmd
{
    class Program
    {
        /// <summary>
        /// The image file every later step works on; Open creates it and a -d conversion replaces
        /// it with the converted file.
        /// </summary>
        private static x9View.ImageFile m_file = null;
        /// <summary>
        /// Writer for the analysis CSV and then the empty .sem file; open only while Open writes
        /// them, null otherwise.
        /// </summary>
        private static StreamWriter m_analysisLog = null;
        /// <summary>
        /// Created and loaded in Open; the conversion step in Main sets flags on it, so that step
        /// must come after Open.
        /// </summary>
        private static ApplicationSettings mySettings = null;
        /// <summary>
        /// Filled by m_file_EventCreated while the file opens, parses and analyzes; Open assigns a
        /// new list before subscribing.
        /// </summary>
        private static List<AnalyzeLogItem> logItems = null;
        /// <summary>
        /// Log columns in display order with the error-number column left out; decides both header
        /// and cell order of the analysis CSV.
        /// </summary>
        private static List<LogColumn> ordered = null;

        /// <summary>
        /// Parses all arguments in one pass, then acts on them. An option takes its value from the
        /// next argument, so i is advanced inside the switch; an option left without its value
        /// prints an error and clears wasValid. Option names are compared after ToLower, so -B and
        /// /byteorder are the same option.
        /// </summary>
        static void Main(string[] args)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            bool wasValid = true;
            for (int i = 0; i < args.Length;i++)
            {
                string value = args[i];
                // Arguments starting with - or / are options; anything else is taken as the source
                // file path.
                if (value[0] == '-' || value[0] == '/')
                {
                    string param = value.Substring(1).ToLower();
                    switch (param)
                    {
                        case "b":
                        case "byteorder":
                            {
                                // Pre-increments i to the value slot; if that reaches args.Length
                                // the option had no value.
                                if ((i = i + 1) == args.Length)
                                {
                                    Console.WriteLine("ERROR: byte order parameter not specified.");
                                    wasValid = false;
                                    break;
                                }
                                value = args[i].ToLower();
                                if (value == "intel")
                                {
                                    parameters["byteOrder"] = ByteOrder.Intel;
                                    wasValid = true;
                                    break;
                                }
                                else if (value == "motorola")
                                {
                                    parameters["byteOrder"] = ByteOrder.Motorola;
                                    wasValid = true;
                                    break;
                                }
                                Console.WriteLine("ERROR: \"intel\" or \"motorola\" are the only valid settings for byte order.");
                                wasValid = false;
                                break;
                            }
                        case "c":
                        case "codepage":
                            {
                                if ((i = i + 1) == args.Length)
                                {
                                    Console.WriteLine("ERROR: codepage parameter not specified.");
                                    wasValid = false;
                                    break;
                                }
                                value = args[i].ToLower();
                                if (value == "ascii")
                                {
                                    parameters["codepage"] = CodePage.ASCII;
                                    wasValid = true;
                                    break;
                                }
                                else if (value == "ebcdic")
                                {
                                    parameters["codepage"] = CodePage.EBCDIC;
                                    wasValid = true;
                                    break;
                                }
                                Console.WriteLine("ERROR: \"ascii\" or \"ebcdic\" are the only valid settings for codepage.");
                                wasValid = false;
                                break;
                            }
                        case "d":
                            {
                                if ((i = i + 1) == args.Length)
                                {
                                    Console.WriteLine("ERROR: target version not specified.");
                                    wasValid = false;
                                    break;
                                }
                                value = args[i].ToLower();
                                // The lowered value must equal a Standard's Abbreviation exactly;
                                // the matching Standard object, not the text, is stored under
                                // targetVersion for the conversion step. Because Add is used,
                                // giving -d twice throws.
                                var specs = Standard.All;
                                wasValid = false;
                                foreach (var std in specs)
                                {
                                    if (std.Abbreviation == value)
                                    {
                                        wasValid = true;
                                        parameters.Add("targetVersion", std);
                                        break;
                                    }
                                }
                                if (!wasValid) Console.WriteLine("ERROR: unrecognized target version, \"" + args[i] + "\".");
                                break;
                            }
                        case "v":
                        case "version":
                        case "ver":
                            {
                                if ((i = i + 1) == args.Length)
                                {
                                    Console.WriteLine("ERROR: specification version not specified.");
                                    wasValid = false;
                                    break;
                                }
                                value = args[i].ToLower();
                                // Same lookup as -d, but stored under ver, which Open passes to
                                // ImageFile.Open as the standard for reading the source; -d
                                // instead picks the standard to convert to.
                                var specs = Standard.All;
                                wasValid = false;
                                foreach (var std in specs)
                                {
                                    if (std.Abbreviation == value)
                                    {
                                        wasValid = true;
                                        parameters.Add("ver", std);
                                        break;
                                    }
                                }
                                if (!wasValid) Console.WriteLine("ERROR: unrecognized version, \"" + args[i] + "\".");
                                break;
                            }
                        case "o":
                        case "output":
                        case "out":
                            {
                                if ((i = i + 1) == args.Length)
                                {
                                    Console.WriteLine("ERROR: destination file not specified.");
                                    wasValid = false;
                                    break;
                                }
                                // An existing destination path is an error, so an output file is
                                // never overwritten.
                                if (File.Exists(args[i]))
                                {
                                    Console.WriteLine("ERROR: destination file already exists.");
                                    wasValid = false;
                                    break;
                                }
                                parameters.Add("dst", args[i]);
                                break;
                            }
                        case "s":
                        case "select":
                        case "sel":
                            {
                                if ((i = i + 1) == args.Length)
                                {
                                    Console.WriteLine("ERROR: select rule not specified.");
                                    wasValid = false;
                                    break;
                                }
                                // The rule text is parsed now so a bad expression fails before any
                                // file is opened; a parse exception only clears wasValid, with no
                                // message printed.
                                Rule r = new Rule();
                                try
                                {
                                    r.Parse(args[i]);
                                    parameters.Add("qry", r);
                                }
                                catch (Exception)
                                {
                                    wasValid = false;
                                }
                                break;
                            }
                        case "a":
                        case "analyze":
                            {
                                if ((i = i + 1) == args.Length)
                                {
                                    Console.WriteLine("ERROR: analysis log file not specified.");
                                    wasValid = false;
                                    break;
                                }
                                // As with -o, the log path must not exist yet; Open creates it and
                                // also a sibling file with .sem appended.
                                if (File.Exists(args[i]))
                                {
                                    Console.WriteLine("ERROR: analysis log file already exists.");
                                    wasValid = false;
                                    break;
                                }
                                parameters.Add("ana", args[i]);
                                break;
                            }
                        case "f":
                        case "format":
                            {
                                // Only 937, 936 and csv are accepted; Save maps them to Image, FRB
                                // and Csv. If -f is the last argument nothing is stored and no
                                // error is printed, so Save keeps its Image default.
                                if ((i = i + 1) < args.Length)
                                {
                                    var format = args[i].ToLower();
                                    if (format == "937" || format == "936" || format == "csv") parameters.Add("format", format);
                                    else
                                    {
                                        Console.WriteLine("ERROR: invalid destination format specified.");
                                        wasValid = false;
                                        break;
                                    }
                                }
                                break;
                            }
                        case "h":
                        case "?":
                            {
                                // Only the key matters; the null value marks that help was asked
                                // for, and the usage text then replaces all processing.
                                parameters.Add("hlp", null);
                                break;
                            }
                        default:
                            {
                                Console.WriteLine("ERROR: unrecognized command, \"" + value + "\".");
                                wasValid = false;
                                break;
                            }
                    }
                }
                else
                {
                    // A non-option argument names the source file and must already exist; a second
                    // one makes Add throw on the repeated src key.
                    if (File.Exists(value)) parameters.Add("src", value);
                    else
                    {
                        Console.WriteLine("ERROR: source file, \"" + value + "\", does not exist.");
                        wasValid = false;
                        // This break is outside the switch, so it ends the argument loop at the
                        // first missing source file.
                        break;
                    }
                }
            }
            // Nothing runs unless wasValid is still true after the last argument.
            if (wasValid)
            {
                Console.WriteLine();
                if (parameters.ContainsKey("hlp"))
                {
                    Console.WriteLine("usage: x9Cmd [options] <source file>");
                    Console.WriteLine();
                    Console.WriteLine("    -a <file>       Analysis log file.");
                    Console.WriteLine("    -b <byteOrder>  Byte order to use when saving a file (intel, motorola).");
                    Console.WriteLine("    -c <codepage>   Codepage to use when saving a file (ascii, ebcdic).");
                    Console.WriteLine("    -d <version>    The specification that should be used when");
                    Console.WriteLine("                    writing out the output file.");
                    Console.WriteLine("    -f <format>     The format used when writing out the output");
                    Console.WriteLine("                    file.");
                    Console.WriteLine("    -h              Displays this message.");
                    Console.WriteLine("    -o <file>       Specifies the output file.");
                    Console.WriteLine("    -s <expr>       An expression for selecting items. Please see");
                    Console.WriteLine("                    the viewer help for specifics on this value.");
                    Console.WriteLine();
                    Console.WriteLine("                        ex: \"25,7 > 0\"");
                    Console.WriteLine();
                    Console.WriteLine("                    Please note that the entire string should be");
                    Console.WriteLine("                    enclosed in quotes and any quoted strings within");
                    Console.WriteLine("                    should be escaped (ie. \"25,7 = \\\"abcd\\\"\").");
                    Console.WriteLine();
                    Console.WriteLine("    -v <version>    The specification that should be used when");
                    Console.WriteLine("                    parsing the source file. It may be any one of");
                    Console.WriteLine("                    the following values:");
                    Console.WriteLine();
                    // Lists each known standard with its abbreviation left-aligned in a
                    // 12-character column; these abbreviations are the values -v and -d accept.
                    foreach (var s in Standard.All)
                    {
                        Console.WriteLine("                    {0,-12}{1}", s.Abbreviation, s.Description);
                    }
                    Console.WriteLine();
                }
                else
                {
                    // Echoes the parsed parameters; objects such as Standard and Rule print
                    // through their ToString.
                    foreach (var k in parameters.Keys) Console.WriteLine(k + ": " + parameters[k]);
                    Console.WriteLine();
                    if (!parameters.ContainsKey("src"))
                        Console.WriteLine("ERROR: source file not specified.");
                    else
                    {
                        // Default standards from the saved settings are copied into Standard's
                        // static defaults before Open, so they are in effect while the file is
                        // read.
                        ApplicationSettings settings = ApplicationSettings.GetSettings();

                        Standard.Default937 = settings.Default937;
                        Standard.Default180 = settings.Default180;
                        Standard.DefaultUCD = settings.DefaultUCD;
                        Standard.DefaultCRD = settings.DefaultCRD;

                        // Without the license nothing is opened, converted or saved.
                        if (AmpLM.IsFreeVersion) Console.WriteLine("ERROR: required license not present.");
                        else
                        {
                            // Open returns false when opening, parsing or analysis threw, so the
                            // steps below never run on a partly loaded file.
                            if (Program.Open(parameters))
                            {
                                Console.WriteLine("Items: " + m_file.ItemCount);
                                var rootNode = m_file.Root;

                                if (parameters.ContainsKey("qry"))
                                {
                                    var qry = (Rule)parameters["qry"];
                                    int matches = 0;
                                    // Selection: Root.Delete is called first, then Restore on each
                                    // item whose components the rule matches under the file's
                                    // standard. An item whose match throws is reported with its
                                    // 1-based number and skipped, so the loop goes on. With zero
                                    // matches Main returns before conversion and saving.
                                    m_file.Root.Delete();
                                    for (int i = 0; i < m_file.ItemCount; i++)
                                    {
                                        var item = m_file.GetItem(i);
                                        try
                                        {
                                            if (qry.IsMatch(m_file.Standard, item.Components))
                                            {
                                                item.Restore();
                                                matches++;
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            Console.WriteLine("ERROR [ITEM " + (i + 1) + "]: " + ex.Message);
                                        }
                                    }
                                    Console.WriteLine("Selected: " + matches);
                                    if (matches == 0) return;
                                }
                                if (parameters.ContainsKey("targetVersion"))
                                {
                                    // Builds a new ImageFile from m_file under the target
                                    // standard; if that standard has no parser for the new file it
                                    // is parsed with a silent progress callback, passing true
                                    // where Open passes the UseAbsoluteIndices setting.
                                    var file = new ImageFile();
                                    var ver = (Standard)parameters["targetVersion"];
                                    file.Convert((Standard)parameters["targetVersion"], m_file);

                                    if (file.Standard.GetParser(file) == null)
                                    {
                                        var ctx = new UserContext();
                                        ProgressCallback progress = new ProgressCallback(Program.ConvertProgress);
                                        file.Parse(progress, ctx, true);
                                    }
                                    // From here on m_file is the converted file, so Save writes
                                    // the converted data.
                                    m_file = file;
                                    // mySettings was set by Open, which has returned true because
                                    // this block sits inside its success branch.
                                    mySettings.UpdateFields = true;
                                    mySettings.UpdateTotals = true;
                                }
                                // Save's result is not checked; a failed save only prints its
                                // exception.
                                if (parameters.ContainsKey("dst"))
                                {
                                    Program.Save(parameters);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Progress callback for conversion parsing: prints nothing and never cancels.
        /// </summary>
        private static void ConvertProgress(int percentComplete, int recordsProcessed, object userContext, out bool doCancel)
        {
            doCancel = false;
        }

        /// <summary>
        /// Writes the percentage followed by a carriage return so each update overwrites the same
        /// console line; never asks to cancel.
        /// </summary>
        private static void UpdateProgress(int percentComplete, int recordsProcessed, object userContext, out bool doCancel)
        {
            Console.Write(percentComplete + "%\r");
            doCancel = false;
        }
        /// <summary>
        /// Loads the source into m_file and, with -a, writes the analysis log. Steps run in order:
        /// open, parse when the standard has no parser for the file, then analyze. Returns true
        /// only if src is present and no step threw; an exception prints its message and stack
        /// trace and gives false.
        /// </summary>
        private static bool Open(Dictionary<string, object> parameters)
        {
            bool wasOpen = false;
            if (parameters.ContainsKey("src"))
            {
                // A new ApplicationSettings loaded here, separate from the instance Main read with
                // GetSettings.
                mySettings = new ApplicationSettings();
                mySettings.Load();

                m_file = new x9View.ImageFile();
                m_file.UpdateFields = true;
                Standard standard = null;

                // Without -v, standard stays null and is passed to Open as null.
                if (parameters.ContainsKey("ver")) standard = (Standard)parameters["ver"];

                UserContext cbContext = new UserContext();
                ProgressCallback progress = new ProgressCallback(Program.UpdateProgress);

                Console.WriteLine("Opening file...");
                try
                {
                    logItems = new List<AnalyzeLogItem>();
                    // Subscribed before Open so log events raised during open, parse and analysis
                    // all reach logItems.
                    m_file.EventCreated += new LogEventHandler(m_file_EventCreated);
                    m_file.Open((string)parameters["src"], standard, progress, cbContext, false);
                    if (m_file.Standard.GetParser(m_file) == null)
                    {
                        Console.WriteLine("Parsing file...");
                        // The same context is used for each phase, so it is reset before parse and
                        // again before analysis.
                        cbContext.Reset();
                        m_file.Parse(progress, cbContext, mySettings.UseAbsoluteIndices);
                    }
                    Console.WriteLine("Records: " + m_file.RecordCount);
                    if (parameters.ContainsKey("ana"))
                    {
                        string analyzepath = (string)parameters["ana"];
                        string sempath = analyzepath + ".sem";

                        m_analysisLog = File.CreateText(analyzepath);
                        ordered = new List<LogColumn>();
                        // Orders columns by DisplayIndex: for each display slot i the first column
                        // whose DisplayIndex equals i is taken. Example: columns A, B, C with
                        // DisplayIndex 2, 0, 1 give B, C, A. A slot no column claims is skipped,
                        // and the error-number column is dropped.
                        for (int i = 0; i < mySettings.LogColumns.Length; i++)
                        {
                            for (int j = 0; j < mySettings.LogColumns.Length; j++)
                            {
                                if (mySettings.LogColumns[j].DisplayIndex == i)
                                {
                                    if (mySettings.LogColumns[j].Guid != LogColumn.TheErrorNumberID) ordered.Add(mySettings.LogColumns[j]);
                                    break;
                                }
                            }
                        }
                        // The header row is written before analysis; ordered needs at least one
                        // column, since ordered[0] is read directly and an empty list would throw
                        // into the catch below.
                        m_analysisLog.Write("\"" + ordered[0].Title + "\"");
                        for (int i = 1; i < ordered.Count; i++)
                        {
                            m_analysisLog.Write(",\"" + ordered[i].Title + "\"");
                        }
                        cbContext.Reset();
                        m_file.Analyze(progress, cbContext);

                        // Ends the header row with one extra quoted cell holding the number of
                        // collected log items, then writes one row per item with a quoted cell for
                        // each ordered column.
                        m_analysisLog.Write(",\"" + logItems.Count + "\"\r\n");
                        foreach (var item in logItems)
                        {
                            // Each cell comes from FormatColumnDataForDisplay, with
                            // UseAbsoluteIndices deciding whether item cells include CBI.
                            string display = FormatColumnDataForDisplay(item, ordered[0].Guid, mySettings.UseAbsoluteIndices);
                            m_analysisLog.Write("\"" + display + "\"");
                            for (int i = 1; i < ordered.Count; i++)
                            {
                                display = FormatColumnDataForDisplay(item, ordered[i].Guid, mySettings.UseAbsoluteIndices);
                                m_analysisLog.Write(",\"" + display + "\"");
                            }
                            m_analysisLog.Write("\r\n");
                        }
                        m_analysisLog.Close();
                        m_analysisLog = null;
                        // After the log is closed, an empty file named by appending .sem to the
                        // log path is created, e.g. log.csv gives log.csv.sem.
                        m_analysisLog = File.CreateText(sempath);
                        m_analysisLog.Close();
                        m_analysisLog = null;
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine(e.Message);
                    Console.WriteLine(e.StackTrace);
                    return false;
                }

                wasOpen = true;
            }
            return wasOpen;
        }

        /// <summary>
        /// Collects each log event's item; events are ignored while the list is null.
        /// </summary>
        private static void m_file_EventCreated(object sender, LogEvent e)
        {
            if (logItems != null) logItems.Add(e.logItem);
        }
        /// <summary>
        /// Writes m_file to the -o path, with Image format, Intel byte order and ASCII codepage
        /// unless -f, -b or -c chose otherwise. Returns true on success; an exception is printed
        /// and gives false.
        /// </summary>
        private static bool Save(Dictionary<string, object> parameters)
        {
            bool wasSaved = false;
            if (parameters.ContainsKey("dst") && m_file != null)
            {
                try
                {
                    UserContext cbContext = new UserContext();
                    ProgressCallback progress = new ProgressCallback(Program.UpdateProgress);

                    File_Types.x9StreamType format = File_Types.x9StreamType.Image;

                    if (parameters.ContainsKey("format"))
                    {
                        // The keys are the strings already checked in Main, so one of the three
                        // cases matches.
                        switch ((string)parameters["format"])
                        {
                            case "936":
                                format = File_Types.x9StreamType.FRB;
                                break;
                            case "937":
                                format = File_Types.x9StreamType.Image;
                                break;
                            case "csv":
                                format = File_Types.x9StreamType.Csv;
                                break;
                        }
                    }

                    x9View.ByteOrder byteOrder = ByteOrder.Intel;
                    if (parameters.ContainsKey("byteOrder")) byteOrder = (ByteOrder)parameters["byteOrder"];

                    x9View.CodePage codepage = CodePage.ASCII;
                    if (parameters.ContainsKey("codepage")) codepage = (CodePage)parameters["codepage"];

                    m_file.Save((string)parameters["dst"], format, File_Types.x9StreamOptions.Default, byteOrder, codepage, progress, cbContext);
                    wasSaved = true;
                }
                catch (Exception e)
                {
                    Console.WriteLine(e.Message);
                    Console.WriteLine(e.StackTrace);
                }
            }
            return wasSaved;
        }

        /// <summary>
        /// Returns the CSV cell text for one log item and column ID. Index columns show an empty
        /// cell when the index is zero or less; any ID not listed gives an empty string.
        /// </summary>
        public static string FormatColumnDataForDisplay(AnalyzeLogItem item, string guid, bool useAbsolute)
        {
            switch (guid)
            {
                case LogColumn.TheAmountID:
                    {
                        return FormatForDisplay(item.Amount, item.IsCanadian);
                    }
                case LogColumn.TheBundleID:
                    {
                        return item.BundleIndex <= 0 ? "" : item.BundleIndex.ToString();
                    }
                case LogColumn.TheCashLetterID:
                    {
                        return item.CashLetterIndex <= 0 ? "" : item.CashLetterIndex.ToString();
                    }
                case LogColumn.TheLogCodeID:
                    {
                        // Only an frbCode yields a numeric code, shown as six zero-padded digits,
                        // e.g. 42 becomes 000042; other codes give an empty cell.
                        frbCode fc = item.Code as frbCode;
                        if (fc == null) return "";
                        else return fc.ErrorCode.ToString("D6");
                    }
                case LogColumn.TheLogMessageID:
                    {
                        return item.FormatForDisplay();
                    }
                case LogColumn.TheECEID:
                    {
                        return item.ECE;
                    }
                case LogColumn.TheFieldID:
                    {
                        // A FieldIndex of 0 shows empty; others are shown plus one, so 6 displays
                        // as 7.
                        return item.FieldIndex == 0 ? "" : (item.FieldIndex + 1).ToString();
                    }
                case LogColumn.TheItemID:
                    {
                        if (item.ItemIndex <= 0) return "";
                        else
                        {
                            string s = item.ItemIndex.ToString();
                            // With absolute indices on, the CBI value follows in parentheses, e.g.
                            // 12 (340).
                            if (useAbsolute) s += " (" + item.CBI + ")";
                            return s;
                        }
                    }
                case LogColumn.TheRecordID:
                    {
                        return item.RecordIndex <= 0 ? "" : item.RecordIndex.ToString();
                    }
                case LogColumn.TheCrecordID:
                    {
                        return item.RecordNumber <= 0 ? "" : item.RecordNumber.ToString();
                    }
                case LogColumn.TheErrorNumberID:
                    {
                        return "";
                    }
                case LogColumn.TheFieldValueID:
                    {
                        return item.Field.Text;
                    }
                // This column shows the item's weight: REJ for Reject, THR for Threat, empty
                // otherwise.
                case LogColumn.TheFileOffsetID:
                    {
                        switch (item.Weight)
                        {
                            case x9View.FRB_Weight.Reject: return "REJ";
                            case x9View.FRB_Weight.Threat: return "THR";
                            default: return "";
                        }
                    }
            }
            return "";
        }
        /// <summary>
        /// Turns a value into display text by its runtime type; null and types not listed yield an
        /// empty string.
        /// </summary>
        public static string FormatForDisplay(object obj, bool isCanadian)
        {
            string s = "";
            if (obj is x9View.Fields.x9Amount)
            {
                x9Amount amt = obj as x9Amount;
                // Uses the current culture's currency symbol and layout, then appends CDN or USD
                // by the Canadian flag, e.g. 12.5 under en-US with isCanadian false gives $12.50
                // USD.
                s += ((decimal)amt).ToString("C", CultureInfo.CurrentCulture) + " " + (isCanadian ? "CDN" : "USD");
            }
            else if (obj is x9View.Fields.x9Date)
            {
                DateTime date = (DateTime)(obj as x9Date);
                // DateTime.MinValue is treated as an empty date and gives an empty string.
                if (date == DateTime.MinValue) return "";
                if (isCanadian)
                {
                    // For Canadian items the thread culture is switched to en-CA only for
                    // ToShortDateString, then the previous culture is put back.
                    var current = System.Threading.Thread.CurrentThread.CurrentCulture;
                    System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-CA");
                    s = date.ToShortDateString();
                    System.Threading.Thread.CurrentThread.CurrentCulture = current;
                }
                else
                {
                    s = date.ToShortDateString();
                }
            }
            else if (obj is DateTime)
            {
                DateTime date = (DateTime)obj;
                if (date == DateTime.MinValue) return "";
                if (isCanadian)
                {
                    var current = System.Threading.Thread.CurrentThread.CurrentCulture;
                    System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-CA");
                    s = date.ToShortDateString();
                    System.Threading.Thread.CurrentThread.CurrentCulture = current;
                }
                else
                {
                    s = date.ToShortDateString();
                }
            }
            else if (obj is x9View.Fields.x9Time)
            {
                // Times use a 24-hour HH:mm pattern, e.g. 14:05.
                s = ((DateTime)(x9View.Fields.x9Time)obj).ToString("HH:mm");
            }
            else if (obj is long) s = obj.ToString();
            else if (obj is int) s = obj.ToString();
            else if (obj is string) s = (string)obj;
            else if (obj is char) s = obj.ToString();
            return s;
        }
    }
}
