// Stands in for the native Ax9Lib64.dll: X9 files to and from CSV, fixed-length text and NSF.
//  CSV: one record a line, one column per field (field 1, the record type, first), at full
//   width. A 52's image column (field 19) names the image: a TIFF file beside the CSV
//   (single-image TIFF) or "offset;length" in the blob "<csv>.img".
//  Fixed-length text: one record a line, its text as it stands (80 columns); images left out.
//  NSF: a header line "<x9 file>,<image file>,0,<image bytes>", then one line an item:
//   0 item no, 1 payor routing (9), 2 front image file, 3 front offset, 4 front length, 5 back
//   image file, 6 back offset, 7 back length, 8 amount (cents), 9 on-us, 10 aux on-us, 11 EPC,
//   12 documentation type, 13 return acceptance, 14 MICR valid, 15 BOFD indicator, 16 correction
//   indicator, 17 archive type, 18 bundle business date, 19 bundle id, 20 cash letter id, 21 cash
//   letter business date, 22 ECE institution routing, 23 destination routing, 24 collection type,
//   25 cycle number, 26 image creator date, 27 item sequence number. The blob form keeps the
//   images in one file; the SIT form (single-image TIFF) one file an image, offset 0.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MelsaRia.X9Lib;

namespace Ax9Lib
{
    static class Formats
    {
        static string Quote(string s) => s.Contains(',') || s.Contains('"') ? "\"" + s.Replace("\"", "\"\"") + "\"" : s;

        static List<string> SplitCsv(string line)
        {
            var fields = new List<string>();
            var sb = new StringBuilder();
            bool quoted = false;
            for (int i = 0; i < line.Length; i++)
            {
                char c = line[i];
                if (quoted && c == '"' && i + 1 < line.Length && line[i + 1] == '"') { sb.Append('"'); i++; }
                else if (c == '"') quoted = !quoted;
                else if (c == ',' && !quoted) { fields.Add(sb.ToString()); sb.Clear(); }
                else sb.Append(c);
            }
            fields.Add(sb.ToString());
            return fields;
        }

        public static X9Result ToCsv(Job j)
        {
            var f = Engine.Load(j.Source);
            var csv = j.Output(".csv");
            var lines = new List<string>();
            using var blob = j.SingleImageTiff ? null : new FileStream(csv + ".img", FileMode.Create);
            int n = 0;
            foreach (var r in f.Records)
            {
                var w = r.Widths();
                var fields = Enumerable.Range(1, w.Length).Select(i => r.Get(i)).ToList();
                if (r.Type == "52")
                {
                    if (j.SingleImageTiff)
                    {
                        var name = $"{Path.GetFileName(csv)}_{++n}.tif";
                        File.WriteAllBytes(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(csv)), name), r.Image);
                        fields.Add(name);
                    }
                    else
                    {
                        fields.Add($"{blob.Position};{r.Image.Length}");
                        blob.Write(r.Image);
                    }
                }
                var line = string.Join(",", fields.Select(Quote));
                lines.Add(j.ReplaceNulls ? line.Replace('\0', ' ') : line);
            }
            File.WriteAllLines(csv, lines, Encoding.Latin1);
            j.OutData = csv;
            return X9Result.Success;
        }

        public static X9Result FromCsv(Job j)
        {
            if (!File.Exists(j.Source)) throw new FileNotFoundException("Input file not found: " + j.Source, j.Source);
            var folder = Path.GetDirectoryName(Path.GetFullPath(j.Source));
            var f = new X9File { Ebcdic = j.ToChar != X9CharType.Ascii, BigEndian = j.ToByte != X9ByteOrder.Intel };
            byte[] blob = null;
            int lineNo = 0;
            foreach (var line in File.ReadAllLines(j.Source, Encoding.Latin1))
            {
                lineNo++;
                if (line.Trim().Length == 0) continue;
                var fields = SplitCsv(line);
                if (fields[0].Length != 2 || !fields[0].All(char.IsDigit))
                    throw new X9Exception(X9Result.CsvSourceFormatError, $"Line {lineNo}: no record type in \"{fields[0]}\"");
                if (fields[0] == "52")
                {
                    if (fields.Count != 19) throw new X9Exception(X9Result.CsvSourceFormatError, $"Line {lineNo}: a 52 needs 19 fields");
                    var image = fields[18];
                    byte[] data;
                    if (image.Contains(';'))
                    {
                        blob ??= File.ReadAllBytes(Path.Combine(folder, Path.GetFileName(j.Source) + ".img"));
                        var p = image.Split(';');
                        data = blob.AsSpan(int.Parse(p[0]), int.Parse(p[1])).ToArray();
                    }
                    else data = image.Length == 0 ? new byte[0] : File.ReadAllBytes(Path.Combine(folder, image));
                    if (j.TiffByte is X9ByteOrder.Intel or X9ByteOrder.Motorola && data.Length > 0) data = Tiff.Reencode(data, false, j.TiffByte);
                    // the image view detail (50) before it gives the size of the image written
                    if (f.Records.Count > 0 && f.Records[^1].Type == "50") f.Records[^1].Set(7, data.Length.ToString("0000000"));
                    f.Records.Add(new Rec(string.Concat(fields.Take(18)), data));
                }
                else f.Records.Add(new Rec(string.Concat(fields)));
            }
            if (f.Records.Count == 0 || f.Records[0].Type != "01") throw new X9Exception(X9Result.CsvSourceFormatError, "The CSV does not start with a 01 record");
            Engine.Save(f, j.Output(".937").Replace(".csv.937", ".937"), j);
            return X9Result.Success;
        }

        public static X9Result ToFixedText(Job j)
        {
            var f = Engine.Load(j.Source);
            var output = j.Output(".txt");
            File.WriteAllLines(output, f.Records.Select(r => j.ReplaceNulls ? r.Text.Replace('\0', ' ') : r.Text), Encoding.Latin1);
            j.OutData = output;
            return X9Result.Success;
        }

        public static X9Result ToNsf(Job j, bool blob)
        {
            var f = Engine.Load(j.Source);
            var nsf = j.Output(".nsf");
            var dir = Path.GetDirectoryName(Path.GetFullPath(nsf));
            var binName = nsf + ".bin";
            using var bin = blob ? new FileStream(binName, FileMode.Create) : null;
            var lines = new List<string>();
            Rec cl = null, bundle = null;
            int itemNo = 0;
            string Store(byte[] image, string side, out long at)
            {
                at = 0;
                if (image == null) return "";
                if (blob) { at = bin.Position; bin.Write(image); return binName; }
                var name = Path.Combine(dir, $"{Path.GetFileName(nsf)}_{itemNo}{side}.tif");
                File.WriteAllBytes(name, image);
                return name;
            }
            for (int i = 0; i < f.Records.Count; i++)
            {
                var r = f.Records[i];
                if (r.Type == "10") cl = r;
                if (r.Type == "20") bundle = r;
                if (r.Type != "25") continue;
                itemNo++;
                var images = f.Records.Skip(i + 1).TakeWhile(x => Fields.ItemLevel(x.Type) && x.Type is not ("25" or "31" or "61")).Where(x => x.Type == "52").Select(x => x.Image).ToList();
                var view = f.Records.Skip(i + 1).TakeWhile(x => Fields.ItemLevel(x.Type) && x.Type is not ("25" or "31" or "61")).FirstOrDefault(x => x.Type == "50");
                var front = Store(images.ElementAtOrDefault(0), "F", out long frontAt);
                var back = Store(images.ElementAtOrDefault(1), "B", out long backAt);
                lines.Add(string.Join(",", new object[]
                {
                    itemNo, r.Get(4) + r.Get(5), front, frontAt, images.ElementAtOrDefault(0)?.Length ?? 0, back, backAt, images.ElementAtOrDefault(1)?.Length ?? 0,
                    r.Get(7), r.Get(6), r.Get(2), r.Get(3), r.Get(9), r.Get(10), r.Get(11), r.Get(12), r.Get(14), r.Get(15),
                    bundle.Get(5), bundle.Get(7), cl.Get(10), cl.Get(5), bundle.Get(4), bundle.Get(3), bundle.Get(2), bundle.Get(9),
                    view?.Get(4) ?? "", r.Get(8),
                }.Select(x => Quote(x.ToString()))));
            }
            lines.Insert(0, string.Join(",", Quote(j.Source), Quote(blob ? binName : ""), 0, blob ? bin.Length : 0));
            File.WriteAllLines(nsf, lines, Encoding.Latin1);
            j.OutData = nsf;
            return X9Result.Success;
        }

        /// <summary>NSF (SIT or blob) to X9: one cash letter per cash letter id, one bundle per bundle id, balanced.</summary>
        public static X9Result FromNsf(Job j)
        {
            if (!File.Exists(j.Source)) throw new FileNotFoundException("Input file not found: " + j.Source, j.Source);
            var lines = File.ReadAllLines(j.Source, Encoding.Latin1).Where(l => l.Trim().Length > 0).Select(SplitCsv).ToList();
            if (lines.Count < 2 || lines.Skip(1).Any(l => l.Count < 28)) throw new X9Exception(X9Result.CsvSourceFormatError, "Not an NSF file: " + j.Source);
            var folder = Path.GetDirectoryName(Path.GetFullPath(j.Source));
            byte[] Image(string file, string at, string len)
            {
                if (file.Length == 0 || len == "0") return null;
                var path = Path.IsPathRooted(file) ? file : Path.Combine(folder, file);
                using var s = File.OpenRead(path);
                var b = new byte[int.Parse(len)];
                s.Position = long.Parse(at);
                s.ReadExactly(b);
                return b;
            }
            var items = lines.Skip(1).ToList();
            var now = DateTime.Now;
            var first = items[0];
            string dest = j.DestinationRouting.Length > 0 ? j.DestinationRouting : first[23];
            string origin = j.CreatorRouting.Length > 0 ? j.CreatorRouting : first[22];
            var f = new X9File { Ebcdic = j.ToChar != X9CharType.Ascii, BigEndian = j.ToByte != X9ByteOrder.Intel };
            var h = Engine.Blank("01");
            foreach (var (n, v) in new[] { (2, "03"), (3, "P"), (4, dest), (5, origin), (6, now.ToString("yyyyMMdd")), (7, now.ToString("HHmm")), (8, "N"), (11, "A"), (12, "US") }) h.Set(n, v);
            f.Records.Add(h);
            foreach (var clGroup in items.GroupBy(l => l[20]))
            {
                var c = Engine.Blank("10");
                var l0 = clGroup.First();
                foreach (var (n, v) in new[] { (2, l0[24].Trim().Length > 0 ? l0[24] : "01"), (3, dest), (4, origin), (5, l0[21]), (6, now.ToString("yyyyMMdd")), (7, now.ToString("HHmm")), (8, "I"), (9, "G"), (10, clGroup.Key), (13, j.Fed ? "C" : " ") }) c.Set(n, v);
                f.Records.Add(c);
                int bundleSeq = 0;
                foreach (var buGroup in clGroup.GroupBy(l => l[19]))
                {
                    var b = Engine.Blank("20");
                    var b0 = buGroup.First();
                    foreach (var (n, v) in new[] { (2, c.Get(2)), (3, dest), (4, origin), (5, b0[18]), (6, now.ToString("yyyyMMdd")), (7, buGroup.Key), (8, (++bundleSeq).ToString("0000")), (9, b0[25]) }) b.Set(n, v);
                    f.Records.Add(b);
                    foreach (var l in buGroup)
                    {
                        var r = Engine.Blank("25");
                        var routing = l[1].PadRight(9);
                        foreach (var (n, v) in new[] { (2, l[10]), (3, l[11]), (4, routing.Substring(0, 8)), (5, routing.Substring(8, 1)), (6, l[9]), (7, l[8].Trim().PadLeft(10, '0')), (8, l[27]), (9, l[12]), (10, l[13]), (11, l[14]), (12, l[15]), (13, "00"), (14, l[16]), (15, l[17]) }) r.Set(n, v);
                        f.Records.Add(r);
                        foreach (var (image, side) in new[] { (Image(l[2], l[3], l[4]), "0"), (Image(l[5], l[6], l[7]), "1") })
                        {
                            if (image == null) continue;
                            var v = Engine.Blank("50");
                            foreach (var (n, x) in new[] { (2, "1"), (3, origin), (4, l[26].Trim().Length > 0 ? l[26] : b0[18]), (5, "00"), (6, "00"), (7, image.Length.ToString("0000000")), (8, side), (9, "00"), (10, "0"), (15, "0") }) v.Set(n, x);
                            f.Records.Add(v);
                            f.Records.Add(new Rec("52" + origin.PadRight(9).Substring(0, 9) + b0[18].PadRight(8).Substring(0, 8) + b0[25].PadLeft(2, '0').Substring(0, 2) + l[27].PadRight(15).Substring(0, 15) + new string(' ', 48) + "0" + "0000000000000000" + "0000" + "00000" + "0000000", image));
                        }
                    }
                    var control = Engine.Blank("70");
                    control.Set(4, "000000000000");
                    f.Records.Add(control);
                }
                f.Records.Add(Engine.Blank("90"));
            }
            f.Records.Add(Engine.Blank("99"));
            Engine.Balance(f, j, true);
            Engine.Save(f, j.Output(".937"), j);
            return X9Result.Success;
        }
    }
}
