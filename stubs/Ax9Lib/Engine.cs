// Stands in for the native Ax9Lib64.dll: the X9.37 file jobs behind the exports.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using MelsaRia.X9Lib;

namespace Ax9Lib
{
    /// <summary>The options of one call, read from the parameter blocks.</summary>
    class Job
    {
        public string Source, Dest = "", Aux = "", Pick = "", Report = "", Data = "";
        public string DestinationRouting = "", CreatorRouting = "", CreatorDate = "", Sequence = "", Account = "";
        public int CashLetter, Bundle, Item, Record, Field, Occurrence, MaxBundleItems, Version61Dest, FileSet;
        public bool ConvertImages, Fed, SingleImageTiff, RepairImages, CorrectMicr, ReplaceNulls;
        public X9CharType ToChar;
        public X9ByteOrder ToByte, TiffByte;
        public X9TotalingScheme ItemScheme, AmountScheme, ImageScheme;
        public bool Add26, Add28;
        public X9YesNoOrDefault AddCreditImages;
        public string DepositorRouting = "", DepositorName = "", DepositorDate = "";
        public int FixedTextType;
        /// <summary>The qualification's tests (Ttp bits) and the file type it expects (Unknown: not tested).</summary>
        public int Tests;
        public X9CharType ShouldBeChar;
        public X9ByteOrder ShouldBeByte;
        public Func<int, int, string, bool> Progress = (t, c, s) => true;
        /// <summary>Text handed back in szData, and the count handed back in nDataLength.</summary>
        public string OutData;
        public int OutCount = -1;

        /// <summary>Where the job writes: the destination file, else the work folder and the input's name plus ext.</summary>
        public string Output(string ext = "") =>
            !string.IsNullOrEmpty(Dest) ? Dest : Path.Combine(Engine.WorkDir, Path.GetFileName(Source) + ext);
    }

    /// <summary>An error with the result code the export answers.</summary>
    class X9Exception : Exception
    {
        public readonly X9Result Result;
        public X9Exception(X9Result result, string message) : base(message) { Result = result; }
    }

    /// <summary>The qualifier's test bits (X9Qualifier's TTP_ constants) that the stand-in's qualification runs.</summary>
    static class Ttp
    {
        public const int Compression = 0x1, Resolution = 0x2, ImageMissing = 0x8, RecordFormat = 0x10, SubFile = 0x80,
            CompressionG4 = 0x100, MultiStrip = 0x200, Resolution200 = 0x400, Fill = 0x800, Bitonal = 0x4000,
            TagsMissing = 0x8000, NotTiff = 0x80000, PhotoInterp = 0x200000, Decompression = 0x400000,
            MicrMismatch = 0x1000000, Balance = 0x4000000, Darkness = 0x8000000, FileType = 0x10000000;
        /// <summary>The X9.100-181 TIFF rules (200 or 240 dpi).</summary>
        public const int Rules181 = Compression | Resolution | SubFile | CompressionG4 | MultiStrip | Fill | Bitonal | TagsMissing | NotTiff | PhotoInterp;
        /// <summary>Tests that read the images' content (MICR, image quality): the imaging licence's.</summary>
        public const int Imaging = MicrMismatch | Darkness;
    }

    static class Engine
    {
        public static string WorkDir = "";
        public static string TraceFile;
        static readonly Dictionary<long, (string file, X9File x9)> Tocs = new Dictionary<long, (string, X9File)>();
        static long nextToc = 1;

        /// <summary>
        /// Runs a job: a failure gives its result code and its text in ax9lib.err in the work folder;
        /// a job on an input file logs its result in the work folder's &lt;input name without extension&gt;.log,
        /// a conversion (keepExtension) in &lt;input name with extension&gt;.log.
        /// </summary>
        public static int Run(string what, Func<X9Result> job, string source = null, bool keepExtension = false)
        {
            X9Result rc;
            string message = null;
            try
            {
                rc = job();
            }
            catch (X9Exception ex) { rc = ex.Result; message = ex.Message; }
            catch (FileNotFoundException ex) { rc = X9Result.FileOrDirDoesNotExist; message = ex.Message; }
            catch (DirectoryNotFoundException ex) { rc = X9Result.FileOrDirDoesNotExist; message = ex.Message; }
            catch (InvalidDataException ex) { rc = X9Result.IOError; message = ex.Message; }
            catch (UnauthorizedAccessException ex) { rc = X9Result.ERR_A_FILE; message = ex.Message; }
            catch (IOException ex) { rc = X9Result.IOError; message = ex.Message; }
            catch (Exception ex) { rc = X9Result.DataProcessingError; message = ex.ToString(); }
            if (message != null)
            {
                Trace($"{what}: {rc} {message}");
                try
                {
                    if (Directory.Exists(WorkDir)) File.WriteAllText(Path.Combine(WorkDir, "ax9lib.err"), $"{DateTime.Now:s} {what}: {(int)rc} {rc}\n{message}\n");
                }
                catch (IOException) { }
            }
            if (!string.IsNullOrEmpty(source) && Directory.Exists(WorkDir))
                try { File.AppendAllText(Path.Combine(WorkDir, (keepExtension ? Path.GetFileName(source) : Path.GetFileNameWithoutExtension(source)) + ".log"), $"{DateTime.Now:s} {what}: {(int)rc} {rc}\n{(message != null ? message + "\n" : "")}"); } catch (IOException) { }
            return (int)rc;
        }

        public static void Trace(string message)
        {
            if (!string.IsNullOrEmpty(TraceFile))
                try { File.AppendAllText(TraceFile, $"{DateTime.Now:s} {message}\n"); } catch (IOException) { }
        }

        public static X9File Load(string file)
        {
            if (!File.Exists(file)) throw new FileNotFoundException("Input file not found: " + file, file);
            return X9File.Load(file);
        }

        /// <summary>Writes the file in the job's encoding and byte order (unknown keeps the input's).</summary>
        public static void Save(X9File f, string path, Job job)
        {
            if (job.ToChar != X9CharType.Unknown) f.Ebcdic = job.ToChar == X9CharType.Ebcdic;
            if (job.ToByte == X9ByteOrder.Intel || job.ToByte == X9ByteOrder.Motorola) f.BigEndian = job.ToByte == X9ByteOrder.Motorola;
            var dir = Path.GetDirectoryName(Path.GetFullPath(path));
            if (!Directory.Exists(dir)) throw new X9Exception(X9Result.ERR_B_FILE, "Output folder not found: " + dir);
            f.Save(path);
        }

        #region Items, fields and the table of contents

        public static X9Result ItemsInFile(string file, out int items, out int cashLetters, out int records, out long amount)
        {
            var f = Load(file);
            var checks = f.Records.Where(r => r.Type is "25" or "31").ToList();
            items = checks.Count;
            cashLetters = f.Records.Count(r => r.Type == "10");
            records = f.Records.Count;
            amount = checks.Sum(r => r.Amount(Fields.AmountField(r.Type)));
            return X9Result.Success;
        }

        public static X9Result GetField(X9File f, Job j)
        {
            var rec = f.Find(j.CashLetter, j.Bundle, j.Item, j.Record, j.Occurrence);
            var value = rec?.Get(j.Field);
            if (value == null) throw new X9Exception(X9Result.ItemNotFound, $"No field {j.Record}.{j.Field} at cash letter {j.CashLetter} bundle {j.Bundle} item {j.Item} occurrence {j.Occurrence}");
            j.OutData = value;
            j.OutCount = value.Length;
            return X9Result.Success;
        }

        public static X9Result SetField(X9File f, Job j)
        {
            var rec = f.Find(j.CashLetter, j.Bundle, j.Item, j.Record, j.Occurrence);
            if (rec == null || !rec.Set(j.Field, j.Data))
                throw new X9Exception(X9Result.ItemNotFound, $"No field {j.Record}.{j.Field} at cash letter {j.CashLetter} bundle {j.Bundle} item {j.Item} occurrence {j.Occurrence}");
            return X9Result.Success;
        }

        public static X9Result SetAll(X9File f, Job j)
        {
            int n = 0;
            foreach (var r in f.Records.Where(r => r.TypeNo == j.Record))
                if (r.Set(j.Field, j.Data)) n++;
            j.OutCount = n;
            // A file without the record has nothing to change: done, none changed.
            return n > 0 || !f.Records.Any(r => r.TypeNo == j.Record) ? X9Result.Success : X9Result.eX9FileRecordsNotFound;
        }

        public static long LoadToc(string file, out int count)
        {
            var f = Load(file);
            count = f.Records.Count;
            lock (Tocs) { Tocs[nextToc] = (file, f); return nextToc++; }
        }

        public static X9File Toc(long handle, string file)
        {
            lock (Tocs)
            {
                if (!Tocs.TryGetValue(handle, out var toc)) throw new X9Exception(X9Result.InvalidArgument, "Unknown TOC handle " + handle);
                return toc.x9;
            }
        }

        public static void UnloadToc(long handle) { lock (Tocs) Tocs.Remove(handle); }

        #endregion

        #region Balance

        /// <summary>Sets the 70, 90 and 99 counts and totals from the items; credits (61) count as the schemes say.</summary>
        public static bool Balance(X9File f, Job j, bool fix)
        {
            bool balanced = true;
            bool includeItem = j.ItemScheme == X9TotalingScheme.Include, includeAmount = j.AmountScheme == X9TotalingScheme.Include;
            bool includeImage = j.ImageScheme != X9TotalingScheme.Exclude;
            long blItems = 0, blAmount = 0, blImages = 0, clItems = 0, clAmount = 0, clImages = 0, clBundles = 0;
            long fItems = 0, fAmount = 0, cls = 0;
            bool inCredit = false;
            void Check(Rec r, int field, long value, int width)
            {
                if (r.Amount(field) != value || r.Get(field).Trim().Length == 0)
                {
                    balanced = false;
                    if (fix) r.Set(field, value.ToString().PadLeft(width, '0'));
                }
            }
            foreach (var r in f.Records)
            {
                switch (r.Type)
                {
                    case "10": clItems = clAmount = clImages = clBundles = 0; cls++; break;
                    case "20": blItems = blAmount = blImages = 0; clBundles++; inCredit = false; break;
                    case "25": case "31": inCredit = false; blItems++; blAmount += r.Amount(Fields.AmountField(r.Type)); break;
                    case "61":
                        inCredit = true;
                        if (includeItem) blItems++;
                        if (includeAmount) blAmount += r.Amount(6);
                        break;
                    case "52": if (!inCredit || includeImage) blImages++; break;
                    case "70":
                        Check(r, 2, blItems, 4); Check(r, 3, blAmount, 12); Check(r, 5, blImages, 5);
                        clItems += blItems; clAmount += blAmount; clImages += blImages;
                        break;
                    case "90":
                        Check(r, 2, clBundles, 6); Check(r, 3, clItems, 8); Check(r, 4, clAmount, 14); Check(r, 5, clImages, 9);
                        fItems += clItems; fAmount += clAmount;
                        break;
                    case "99":
                        Check(r, 2, cls, 6); Check(r, 3, f.Records.Count, 8); Check(r, 4, fItems, 8); Check(r, 5, fAmount, 16);
                        break;
                }
            }
            foreach (var r in f.Records.Where(r => r.Type == "50"))
            {
                var image = f.Records.SkipWhile(x => x != r).Skip(1).FirstOrDefault();
                if (image?.Type == "52" && r.Amount(7) != image.Image.Length) { balanced = false; if (fix) r.Set(7, image.Image.Length.ToString("0000000")); }
            }
            return balanced;
        }

        #endregion

        #region Rewriting: convert, limit, merge, split, copy, delete

        static readonly HashSet<string> Structure = new HashSet<string> { "01", "10", "20", "70", "90", "99" };

        /// <summary>937 to 937: drops the record types listed in the input data, adds the credit, re-encodes images, fixes MICR fields from the aux file.</summary>
        public static X9Result Convert937(Job j)
        {
            var f = Load(j.Source);
            bool images = j.ConvertImages || j.TiffByte is X9ByteOrder.Intel or X9ByteOrder.Motorola;
            var findings = f.Walk().Where(w => images && w.rec.Type == "52" && w.rec.Image.Length > 0)
                .SelectMany(w => Tiff.Check(w.rec.Image).Select(p => (w.cl, w.bu, w.item, $"Record {w.index + 1}: image: {p}"))).ToList();
            var drop = (j.Data ?? "").Split(new[] { ',', ' ', ';' }, StringSplitOptions.RemoveEmptyEntries).ToHashSet();
            var removed = f.Records.Where(r => drop.Contains(r.Type)).ToList();
            f.Records.RemoveAll(r => drop.Contains(r.Type) && !Structure.Contains(r.Type));
            if (drop.Count > 0)
            {
                j.OutData = string.Join("\n", removed.Select(r => r.Text.TrimEnd()));
                j.OutCount = removed.Count;
            }
            if (j.CorrectMicr) findings.AddRange(CorrectMicr(f, j.Aux).Select(w => (w.cl, w.bu, w.item, $"Record {w.index + 1}: MICR fields corrected")));
            if (j.Version61Dest != 0 && j.Account.Length > 0 && !f.Records.Any(r => r.Type == "61")) AddCredits(f, j);
            if (images)
                foreach (var r in f.Records.Where(r => r.Type == "52" && r.Image.Length > 0))
                    r.Image = Tiff.Reencode(r.Image, j.ConvertImages, j.TiffByte);
            Balance(f, j, true);
            Save(f, j.Output(), j);
            WriteReport(j, "Convert937", f, findings);
            return X9Result.Success;
        }

        /// <summary>UCD (X9.100-187): standard level 30, EBCDIC, big-endian records, little-endian TIFF; bad characters become blanks.</summary>
        public static X9Result ConvertToUcd(Job j)
        {
            var f = Load(j.Source);
            int fixedChars = Correct(f, ' ');
            f.Records[0].Set(2, "30");
            foreach (var r in f.Records.Where(r => r.Type == "52" && r.Image.Length > 0))
                r.Image = Tiff.Reencode(r.Image, false, X9ByteOrder.Intel);
            bool balanced = Balance(f, j, false);
            Save(f, j.Output(), j);
            if (!balanced) return X9Result.X91_conversion_error_unable_to_balance_but_complete;
            return fixedChars > 0 ? X9Result.X91_conversion_success_with_nonprintable_bad_data_in_field_removed : X9Result.Success;
        }

        /// <summary>One credit (61) per bundle, first in the bundle, for the bundle's total, with its images and 26/28 when asked.</summary>
        static void AddCredits(X9File f, Job j)
        {
            var front = Path.Combine(WorkDir, "front61.tif");
            var back = Path.Combine(WorkDir, "back61.tif");
            bool images = j.AddCreditImages != X9YesNoOrDefault.No && Exports.HasCreditImages(j.Version61Dest) == 1 && File.Exists(front) && File.Exists(back);
            for (int i = 0; i < f.Records.Count; i++)
            {
                if (f.Records[i].Type != "20") continue;
                var bundle = f.Records[i];
                int end = f.Records.FindIndex(i, r => r.Type == "70");
                long total = f.Records.Skip(i).Take(end - i).Where(r => r.Type == "25").Sum(r => r.Amount(7));
                var credit = new List<Rec>();
                var c = Blank("61");
                c.Set(2, ""); c.Set(3, ""); c.Set(4, j.DepositorRouting.Length > 0 ? j.DepositorRouting : bundle.Get(4));
                c.Set(5, j.Account); c.Set(6, total.ToString("0000000000")); c.Set(7, j.Sequence.Length > 0 ? j.Sequence : bundle.Get(7) + "00000");
                c.Set(8, "G"); c.Set(12, "2");
                credit.Add(c);
                if (j.Add26) { var a = Blank("26"); a.Set(2, "1"); a.Set(3, j.DepositorRouting); a.Set(4, j.DepositorDate); a.Set(5, c.Get(7)); a.Set(8, j.DepositorName); credit.Add(a); }
                if (j.Add28) { var a = Blank("28"); a.Set(2, "01"); a.Set(3, j.DepositorRouting); a.Set(4, j.DepositorDate); a.Set(5, c.Get(7)); credit.Add(a); }
                if (images)
                    foreach (var (file, side) in new[] { (front, "0"), (back, "1") })
                    {
                        var img = File.ReadAllBytes(file);
                        var v = Blank("50"); v.Set(2, "1"); v.Set(3, j.CreatorRouting.Length > 0 ? j.CreatorRouting : bundle.Get(4)); v.Set(4, bundle.Get(5));
                        v.Set(5, "00"); v.Set(6, "00"); v.Set(7, img.Length.ToString("0000000")); v.Set(8, side);
                        var d = new Rec("52" + bundle.Get(4) + bundle.Get(5) + "01" + c.Get(7) + new string(' ', 48) + "0" + "0000000000000000" + "0000" + "00000" + img.Length.ToString("0000000"), img);
                        credit.Add(v); credit.Add(d);
                    }
                f.Records.InsertRange(i + 1, credit);
            }
        }

        public static Rec Blank(string type)
        {
            var w = Fields.Widths[type];
            return new Rec(type + new string(' ', w.Sum() - 2));
        }

        /// <summary>Splits bundles of more than MaxBundleItems items; each new bundle repeats the 20 with the next sequence number.</summary>
        public static X9Result LimitBundles(Job j)
        {
            var f = Load(j.Source);
            if (j.MaxBundleItems > 0)
            {
                var result = new List<Rec>();
                for (int i = 0; i < f.Records.Count; i++)
                {
                    var r = f.Records[i];
                    if (r.Type != "20") { result.Add(r); continue; }
                    int end = f.Records.FindIndex(i, x => x.Type == "70");
                    var items = f.ItemsOf(i + 1, end);
                    int seq = int.TryParse(r.Get(8), out var s) ? s : 0;
                    for (int k = 0; k == 0 || k < items.Count; k += j.MaxBundleItems)
                    {
                        var header = r.Copy();
                        if (k > 0) header.Set(8, (++seq).ToString("0000"));
                        result.Add(header);
                        result.AddRange(items.Skip(k).Take(j.MaxBundleItems).SelectMany(x => x));
                        result.Add(f.Records[end].Copy());
                    }
                    i = end;
                }
                f.Records = result;
            }
            Balance(f, j, true);
            Save(f, j.Output(), j);
            return X9Result.Success;
        }

        /// <summary>One cash letter (MergeCL) or one bundle per cash letter (MergeBU).</summary>
        public static X9Result Merge(Job j, bool cashLetters)
        {
            var f = Load(j.Source);
            string open = cashLetters ? "10" : "20", close = cashLetters ? "90" : "70";
            var result = new List<Rec>();
            Rec pendingClose = null;
            bool opened = false;
            foreach (var r in f.Records)
            {
                if (r.Type == open) { if (opened) continue; opened = true; }
                else if (r.Type == close) { pendingClose = r; continue; }
                else if (!cashLetters && r.Type == "90" || r.Type == "99")
                {
                    if (pendingClose != null) result.Add(pendingClose);
                    pendingClose = null;
                    if (!cashLetters) opened = false;
                }
                result.Add(r);
            }
            f.Records = result;
            Balance(f, j, true);
            Save(f, j.Output(), j);
            return X9Result.Success;
        }

        /// <summary>Appends the cash letters of other X9 files to the first: one 01 and one 99.</summary>
        public static X9Result MergeFiles(Job j, IEnumerable<string> files)
        {
            X9File merged = null;
            foreach (var file in files)
            {
                var f = Load(file);
                if (merged == null) { merged = f; continue; }
                merged.Records.RemoveAt(merged.Records.Count - 1);
                merged.Records.AddRange(f.Records.Skip(1));
            }
            if (merged == null) throw new X9Exception(X9Result.InvalidArgument, "No files to merge");
            Balance(merged, j, true);
            Save(merged, j.Output(), j);
            return X9Result.Success;
        }

        /// <summary>One file per bundle (or cash letter): output name + "_" + n + its extension. The names come back in szData.</summary>
        public static X9Result Split(Job j, bool cashLetters)
        {
            var f = Load(j.Source);
            string open = cashLetters ? "10" : "20", close = cashLetters ? "90" : "70";
            var output = j.Output();
            var names = new List<string>();
            Rec cl = null, clEnd = null;
            for (int i = 0; i < f.Records.Count; i++)
            {
                if (f.Records[i].Type == "10") { cl = f.Records[i]; clEnd = f.Records.Skip(i).First(r => r.Type == "90"); }
                if (f.Records[i].Type != open) continue;
                int end = f.Records.FindIndex(i, r => r.Type == close);
                var part = new X9File { Ebcdic = f.Ebcdic, BigEndian = f.BigEndian };
                part.Records.Add(f.Records[0].Copy());
                if (!cashLetters) part.Records.Add(cl.Copy());
                part.Records.AddRange(f.Records.Skip(i).Take(end - i + 1).Select(r => r.Copy()));
                if (!cashLetters) part.Records.Add(clEnd.Copy());
                part.Records.Add(f.Records[^1].Copy());
                Balance(part, j, true);
                var name = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(output)), $"{Path.GetFileNameWithoutExtension(output)}_{names.Count + 1}{Path.GetExtension(output)}");
                Save(part, name, j);
                names.Add(name);
            }
            j.OutData = string.Join("\n", names);
            j.OutCount = names.Count;
            return X9Result.Success;
        }

        /// <summary>
        /// Pick lists: one item a line, "cash letter,bundle,item,aux on-us,routing,on-us,amount": its 1-based
        /// position (the first three columns, as the suspect import reads them), then its MICR fields as they stand
        /// (the layout the MICR correction reads its list in; a 31 has no aux on-us); lines of only the position are
        /// read too; other lines (the qualification's first, the file's name) are skipped.
        /// </summary>
        public static HashSet<(int, int, int)> ReadPick(string file)
        {
            if (!File.Exists(file)) throw new FileNotFoundException("List file not found: " + file, file);
            return File.ReadAllLines(file).Select(PickItem).Where(k => k != null).Select(k => k.Value).ToHashSet();
        }

        static (int, int, int)? PickItem(string line)
        {
            var p = line.Split(',');
            return p.Length >= 3 && int.TryParse(p[0], out var c) && int.TryParse(p[1], out var b) && int.TryParse(p[2], out var i) ? (c, b, i) : null;
        }

        /// <summary>An item's pick-list line (see ReadPick) from its 25, 31 or 61.</summary>
        static string PickLine(Rec r, int cl, int bu, int item) => $"{cl},{bu},{item}," + r.Type switch
        {
            "25" => $"{r.Get(2)},{r.Get(4)}{r.Get(5)},{r.Get(6)},{r.Get(7)}",
            "31" => $",{r.Get(2)}{r.Get(3)},{r.Get(4)},{r.Get(5)}",
            _ => $"{r.Get(2)},{r.Get(4)},{r.Get(5)},{r.Get(6)}",
        };

        /// <summary>
        /// The report the caller names in szReportFileName (X9Qualifier's command line: &lt;work&gt;\&lt;input name&gt;.xml,
        /// read back by the X9SQL Service's clean-up): the job, the file, its items (FileItems), one NonConformingItem
        /// per item with findings (its cash letter, bundle, item and findings) and the findings outside an item.
        /// </summary>
        static void WriteReport(Job j, string what, X9File f, IEnumerable<(int cl, int bu, int item, string finding)> findings)
        {
            if (j.Report.Length == 0) return;
            var report = new XElement("X9Report", new XElement("Function", what), new XElement("FileName", Path.GetFullPath(j.Source)),
                new XElement("FileItems", f.Records.Count(r => r.Type is "25" or "31")));
            foreach (var g in findings.GroupBy(x => (x.cl, x.bu, x.item)))
                if (g.Key.item == 0) report.Add(g.Select(x => new XElement("Finding", x.finding)));
                else report.Add(new XElement("NonConformingItem", new XElement("CashLetter", g.Key.cl), new XElement("Bundle", g.Key.bu),
                    new XElement("Item", g.Key.item), g.Select(x => new XElement("Finding", x.finding))));
            report.Save(j.Report);
        }

        /// <summary>Keeps (copy) or drops (delete) the listed items into &lt;work&gt;/&lt;input name&gt;_COPY.937 (X9Qualifier's Correct All reads it there); headers and controls stay, totals are balanced.</summary>
        public static X9Result Select(Job j, HashSet<(int, int, int)> items, bool keep)
        {
            var f = Load(j.Source);
            var found = new HashSet<(int, int, int)>();
            var result = new List<Rec>();
            foreach (var w in f.Walk())
            {
                if (w.item == 0) { result.Add(w.rec); continue; }
                bool listed = items.Contains((w.cl, w.bu, w.item));
                if (listed) found.Add((w.cl, w.bu, w.item));
                if (listed == keep) result.Add(w.rec);
            }
            if (found.Count == 0) throw new X9Exception(X9Result.ItemNotFound, "None of the listed items is in " + j.Source);
            f.Records = result;
            Balance(f, j, true);
            Save(f, j.OutData = j.Output("_COPY.937"), j);
            return X9Result.Success;
        }

        #endregion

        #region Qualification and correction

        static bool Bad(char c) => c < 0x20 || c > 0x7E;

        /// <summary>Replaces every character outside printable ASCII in the record text with the given one; the count replaced.</summary>
        public static int Correct(X9File f, char with)
        {
            int n = 0;
            foreach (var r in f.Records)
            {
                if (!r.Text.Any(Bad)) continue;
                n += r.Text.Count(Bad);
                r.Text = new string(r.Text.Select(c => Bad(c) ? with : c).ToArray());
            }
            return n;
        }

        public static X9Result BadCharCorrection(Job j)
        {
            var f = Load(j.Source);
            var findings = f.Walk().Where(w => w.rec.Text.Any(Bad)).Select(w => (w.cl, w.bu, w.item, $"Record {w.index + 1}: record {w.rec.Type} has invalid characters")).ToList();
            int n = Correct(f, '*');
            Save(f, j.Output(), j);
            WriteReport(j, "BadCharCorrection", f, findings);
            j.OutCount = n;
            return n > 0 ? X9Result.InvalidCharsInSourceFile : X9Result.Success;
        }

        /// <summary>
        /// The exchange test of the tests the caller selects (j.Tests, Ttp bits): record order and
        /// field content (numeric fields, bad characters), the items' images (missing, decoding,
        /// TIFF tags), the file's totals and its type (encoding, byte order). Non-conforming items go
        /// to the pick list (after a first line naming the file), the findings to the report (text in
        /// szData, XML in the report file).
        /// </summary>
        public static X9Result Qualify(Job j, out int nonConforming, out int items)
        {
            bool On(int bit) => (j.Tests & bit) != 0;
            if (On(Ttp.Imaging)) throw new X9Exception(X9Result.LicenseRequired, "MICR match and image darkness read the images: the imaging licence is required");
            var f = Load(j.Source);
            var report = new StringBuilder();
            var pick = new List<string> { Path.GetFullPath(j.Source) };
            bool badChars = false;
            string last = null;
            var order = new Dictionary<string, string[]>
            {
                ["01"] = new string[] { null }, ["10"] = new[] { "01", "90" }, ["20"] = new[] { "10", "70" },
                ["70"] = new[] { "25", "26", "27", "28", "31", "32", "33", "34", "35", "50", "52", "54", "61", "62", "68", "20" },
                ["90"] = new[] { "70", "10" }, ["99"] = new[] { "90" },
            };
            var numeric = new Dictionary<string, int[]> { ["25"] = new[] { 4, 7 }, ["70"] = new[] { 2, 3, 5 }, ["90"] = new[] { 2, 3, 4, 5 }, ["99"] = new[] { 2, 3, 4, 5 }, ["01"] = new[] { 4, 5, 6 } };
            var badItems = new HashSet<(int, int, int)>();
            var findings = new List<(int, int, int, string)>();
            Rec itemRec = null;
            var withImage = f.Walk().Where(w => w.rec.Type == "52" && w.rec.Image.Length > 0).Select(w => (w.cl, w.bu, w.item)).ToHashSet();
            items = 0;
            foreach (var w in f.Walk())
            {
                var r = w.rec;
                if (r.Type is "25" or "31" or "61") itemRec = r;
                var problems = new List<string>();
                if (On(Ttp.RecordFormat))
                {
                    if (order.TryGetValue(r.Type, out var before) && !before.Contains(last)) problems.Add($"record {r.Type} after {last ?? "start of file"}");
                    if (r.Type is "25" or "31" && last != null && !(Fields.ItemLevel(last) || last == "20")) problems.Add($"item record {r.Type} after {last}");
                    if (numeric.TryGetValue(r.Type, out var nums))
                        foreach (var n in nums.Where(n => !(r.Get(n) ?? "").All(char.IsDigit))) problems.Add($"field {r.Type}.{n} is not numeric");
                    if (r.Text.Any(Bad)) { badChars = true; problems.Add($"record {r.Type} has invalid characters"); }
                }
                if (r.Type is "25" or "31" && On(Ttp.ImageMissing) && !withImage.Contains((w.cl, w.bu, w.item))) problems.Add("no image");
                if (r.Type == "52" && r.Image.Length > 0)
                {
                    problems.AddRange(Tiff.Check(r.Image, j.Tests).Select(p => "image: " + p));
                    if (On(Ttp.Decompression) && !Tiff.Readable(r.Image)) problems.Add("image: can't be decompressed");
                }
                if (r.Type is "25" or "31") items++;
                if (problems.Count > 0)
                {
                    foreach (var p in problems)
                    {
                        report.AppendLine($"Record {w.index + 1} (cash letter {w.cl}, bundle {w.bu}, item {w.item}): {p}");
                        findings.Add((w.cl, w.bu, w.item, $"Record {w.index + 1}: {p}"));
                    }
                    if (w.item > 0 && badItems.Add((w.cl, w.bu, w.item))) pick.Add(PickLine(itemRec, w.cl, w.bu, w.item));
                }
                last = r.Type;
            }
            bool balanced = !On(Ttp.Balance) || Balance(f, j, false);
            if (!balanced) report.AppendLine("The file does not balance (70/90/99 totals).");
            if (!balanced) findings.Add((0, 0, 0, "The file does not balance (70/90/99 totals)."));
            string wrongType = null;
            if (On(Ttp.FileType) && j.ShouldBeChar is X9CharType.Ebcdic or X9CharType.Ascii && f.Ebcdic != (j.ShouldBeChar == X9CharType.Ebcdic))
                wrongType = $"The file is {(f.Ebcdic ? "EBCDIC" : "ASCII")}, not {(f.Ebcdic ? "ASCII" : "EBCDIC")}. ";
            if (On(Ttp.FileType) && j.ShouldBeByte is X9ByteOrder.Intel or X9ByteOrder.Motorola && f.BigEndian != (j.ShouldBeByte == X9ByteOrder.Motorola))
                wrongType += $"The record lengths are {(f.BigEndian ? "Motorola" : "Intel")}, not {(f.BigEndian ? "Intel" : "Motorola")}.";
            if (wrongType != null) report.AppendLine(wrongType.TrimEnd());
            if (wrongType != null) findings.Add((0, 0, 0, wrongType.TrimEnd()));
            nonConforming = badItems.Count;
            report.Insert(0, $"{items} items tested, {nonConforming} non-conforming{(balanced ? "" : ", file does not balance")}{(wrongType != null ? ", wrong file type" : "")}\n");
            if (j.Pick.Length > 0) File.WriteAllLines(j.Pick, pick);
            WriteReport(j, "ExchangeReady", f, findings);
            j.OutData = report.ToString();
            if (badChars) return X9Result.InvalidCharsInSourceFile;
            if (wrongType != null) return X9Result.WrongFileType;
            if (nonConforming > 0) return X9Result.NonConforming;
            return balanced ? X9Result.Success : X9Result.X91_conversion_error_unable_to_balance_and_incomplete;
        }

        /// <summary>
        /// Of the items in a qualification's pick list (its first line names the X9 file), those whose images can't be
        /// read as TIFF, re-encoding can't mend them: their lines, and nothing else (an empty list: none).
        /// </summary>
        public static X9Result NotCorrectable(Job j)
        {
            if (!File.Exists(j.Source)) throw new FileNotFoundException("List file not found: " + j.Source, j.Source);
            var lines = File.ReadAllLines(j.Source);
            var x9 = lines.FirstOrDefault() ?? "";
            if (!File.Exists(x9)) throw new X9Exception(X9Result.InvalidArgument, "The pick list names no X9 file: " + j.Source);
            var f = Load(x9);
            var broken = f.Walk().Where(w => w.rec.Type == "52" && !Tiff.Readable(w.rec.Image)).Select(w => (w.cl, w.bu, w.item)).ToHashSet();
            var pick = lines.Skip(1).Where(l => PickItem(l) is var k && k != null && broken.Contains(k.Value)).Distinct().ToList();
            File.WriteAllLines(j.Pick.Length > 0 ? j.Pick : j.Output(".pick"), pick);
            j.OutCount = pick.Count;
            return X9Result.Success;
        }

        /// <summary>MICR fields from a correction file: lines "cash letter,bundle,item,aux on-us,routing,on-us,amount"; the checks whose fields it changed.</summary>
        static List<(Rec rec, int cl, int bu, int item, int index)> CorrectMicr(X9File f, string aux)
        {
            if (!File.Exists(aux)) throw new X9Exception(X9Result.AuxillaryFileNotSet, "MICR correction file not found: " + aux);
            var fixes = File.ReadAllLines(aux).Select(l => l.Split(',')).Where(p => p.Length >= 7).ToList();
            var changed = new List<(Rec rec, int cl, int bu, int item, int index)>();
            foreach (var w in f.Walk().Where(w => w.rec.Type == "25").ToList())
            {
                var p = fixes.FirstOrDefault(x => x[0] == w.cl.ToString() && x[1] == w.bu.ToString() && x[2] == w.item.ToString());
                if (p == null) continue;
                var before = w.rec.Text;
                w.rec.Set(2, p[3]);
                if (p[4].Length == 9) { w.rec.Set(4, p[4].Substring(0, 8)); w.rec.Set(5, p[4].Substring(8)); }
                w.rec.Set(6, p[5]);
                w.rec.Set(7, p[6]);
                if (w.rec.Text != before) changed.Add(w);
            }
            return changed;
        }

        #endregion
    }
}
