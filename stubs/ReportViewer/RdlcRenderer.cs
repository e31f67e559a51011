// Stand-in for the ReportViewer processing and rendering engine: reads an RDLC definition (report parameters,
// data sets, body text boxes and tablixes) and lays it out on PDF pages (PDFsharp) or TIFF images (System.Drawing).
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml.Linq;
using BitMiracle.LibTiff.Classic;

namespace Microsoft.Reporting.WebForms
{
    /// <summary>
    /// Reads an RDLC definition with RdlcReport.Load, then Render lays its body out through a
    /// Canvas onto PDF or TIFF pages. Items are moved down as text boxes above them grow, and a
    /// block that would cross a page bottom goes to the next page. Only the body and page size are
    /// read: unlike ReportViewer, this stub draws no page header or footer and reads no right
    /// margin.
    /// </summary>
    internal sealed class RdlcParameter
    {
        public string DataType = "String";
        public bool Nullable;
        public string DefaultValue;
    }

    /// <summary>The parts of a report definition the renderer uses.</summary>
    internal sealed class RdlcReport
    {
        public Dictionary<string, RdlcParameter> Parameters = new Dictionary<string, RdlcParameter>(StringComparer.OrdinalIgnoreCase);
        public Dictionary<string, Dictionary<string, string>> DataSets = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
        public XElement Body;
        public double PageWidth, PageHeight, LeftMargin, TopMargin, BottomMargin;

        public static RdlcReport Load(string path)
        {
            var doc = XDocument.Load(path);
            var r = new RdlcReport();
            foreach (var p in Elements(doc.Root, "ReportParameters", "ReportParameter"))
            {
                var def = Elements(p, "DefaultValue", "Values", "Value").FirstOrDefault();
                r.Parameters[(string)p.Attribute("Name")] = new RdlcParameter
                {
                    DataType = Child(p, "DataType")?.Value ?? "String",
                    Nullable = string.Equals(Child(p, "Nullable")?.Value, "true", StringComparison.OrdinalIgnoreCase),
                    DefaultValue = def?.Value
                };
            }
            foreach (var ds in Elements(doc.Root, "DataSets", "DataSet"))
                r.DataSets[(string)ds.Attribute("Name")] = Elements(ds, "Fields", "Field")
                    .ToDictionary(f => (string)f.Attribute("Name"), f => Child(f, "DataField")?.Value ?? (string)f.Attribute("Name"), StringComparer.OrdinalIgnoreCase);
            r.Body = doc.Root.Descendants().First(e => e.Name.LocalName == "Body");
            var page = doc.Root.Descendants().FirstOrDefault(e => e.Name.LocalName == "Page") ?? doc.Root;
            r.PageWidth = Size(Child(page, "PageWidth")?.Value, 612);
            r.PageHeight = Size(Child(page, "PageHeight")?.Value, 792);
            r.LeftMargin = Size(Child(page, "LeftMargin")?.Value, 0);
            r.TopMargin = Size(Child(page, "TopMargin")?.Value, 0);
            r.BottomMargin = Size(Child(page, "BottomMargin")?.Value, 0);
            return r;
        }

        public static XElement Child(XElement e, string name) => e?.Elements().FirstOrDefault(c => c.Name.LocalName == name);

        public static IEnumerable<XElement> Elements(XElement e, params string[] path)
        {
            IEnumerable<XElement> current = new[] { e };
            foreach (var name in path) current = current.SelectMany(c => c.Elements().Where(x => x.Name.LocalName == name));
            return current;
        }

        /// <summary>An RDL size ("1.5in", "2cm", "10mm", "12pt") in points.</summary>
        public static double Size(string s, double fallback)
        {
            if (string.IsNullOrWhiteSpace(s)) return fallback;
            s = s.Trim();
            var unit = s.Substring(s.Length - 2);
            var n = double.Parse(s.Substring(0, s.Length - 2), CultureInfo.InvariantCulture);
            switch (unit)
            {
                case "in": return n * 72;
                case "cm": return n * 72 / 2.54;
                case "mm": return n * 72 / 25.4;
                case "pt": return n;
                case "pc": return n * 12;
                default: throw new FormatException($"Invalid size '{s}' in report definition");
            }
        }
    }

    internal sealed class FontSpec
    {
        public string Family = "Arial";
        public double Size = 10;
        public bool Bold;
        public double LineHeight => Size * 1.2;
    }

    /// <summary>Where pages are drawn; coordinates in points from the page's top left corner.</summary>
    internal abstract class Canvas
    {
        public abstract double Measure(string text, FontSpec font);
        public abstract void Text(int page, double x, double y, string text, FontSpec font);
        public abstract void Rect(int page, double x, double y, double w, double h);
    }

    internal sealed class PdfCanvas : Canvas
    {
        private readonly PdfDocument _doc = new PdfDocument();
        private readonly List<XGraphics> _pages = new List<XGraphics>();
        private readonly Dictionary<string, XFont> _fonts = new Dictionary<string, XFont>();
        private readonly double _w, _h;

        public PdfCanvas(double w, double h)
        {
            if (GlobalFontSettings.FontResolver == null) GlobalFontSettings.FontResolver = new SystemFontResolver();
            _w = w; _h = h;
            Page(0);
        }

        private XGraphics Page(int i)
        {
            while (_pages.Count <= i)
            {
                var p = _doc.AddPage();
                p.Width = XUnit.FromPoint(_w);
                p.Height = XUnit.FromPoint(_h);
                _pages.Add(XGraphics.FromPdfPage(p));
            }
            return _pages[i];
        }

        private XFont Font(FontSpec f)
        {
            var key = f.Family + f.Size + f.Bold;
            if (!_fonts.TryGetValue(key, out var font))
                _fonts[key] = font = new XFont(f.Family, f.Size, f.Bold ? XFontStyleEx.Bold : XFontStyleEx.Regular);
            return font;
        }

        public override double Measure(string text, FontSpec font) => _pages[0].MeasureString(text, Font(font)).Width;
        public override void Text(int page, double x, double y, string text, FontSpec font) => Page(page).DrawString(text, Font(font), XBrushes.Black, x, y, XStringFormats.TopLeft);
        public override void Rect(int page, double x, double y, double w, double h) => Page(page).DrawRectangle(XPens.Black, x, y, w, h);

        public byte[] Save()
        {
            foreach (var g in _pages) g.Dispose();
            using (var ms = new MemoryStream())
            {
                _doc.Save(ms, false);
                return ms.ToArray();
            }
        }
    }

    internal sealed class ImageCanvas : Canvas
    {
        private readonly List<Bitmap> _pages = new List<Bitmap>();
        private readonly List<Graphics> _graphics = new List<Graphics>();
        private readonly double _w, _h;
        private readonly float _dpiX, _dpiY;
        private readonly StringFormat _format = StringFormat.GenericTypographic;

        public ImageCanvas(double w, double h, float dpiX, float dpiY)
        {
            _w = w; _h = h; _dpiX = dpiX; _dpiY = dpiY;
            Page(0);
        }

        private Graphics Page(int i)
        {
            while (_pages.Count <= i)
            {
                var bmp = new Bitmap((int)Math.Ceiling(_w * _dpiX / 72), (int)Math.Ceiling(_h * _dpiY / 72), PixelFormat.Format24bppRgb);
                bmp.SetResolution(_dpiX, _dpiY);
                var g = Graphics.FromImage(bmp);
                g.Clear(Color.White);
                // Points through the world transform: libgdiplus draws text with no regard to a
                // page unit (it put the text at one pixel a point, small at the top left).
                g.ScaleTransform(_dpiX / 72, _dpiY / 72);
                _pages.Add(bmp);
                _graphics.Add(g);
            }
            return _graphics[i];
        }

        // Sized in world units, which are points here.
        private static Font Font(FontSpec f) => new Font(f.Family, (float)f.Size, f.Bold ? FontStyle.Bold : FontStyle.Regular, GraphicsUnit.Pixel);

        public override double Measure(string text, FontSpec font)
        {
            using (var f = Font(font)) return _graphics[0].MeasureString(text, f, int.MaxValue, _format).Width;
        }

        public override void Text(int page, double x, double y, string text, FontSpec font)
        {
            using (var f = Font(font)) Page(page).DrawString(text, f, Brushes.Black, (float)x, (float)y, _format);
        }

        public override void Rect(int page, double x, double y, double w, double h) => Page(page).DrawRectangle(Pens.Black, (float)x, (float)y, (float)w, (float)h);

        /// <summary>Pages first..last (1-based) as one TIFF; a colour depth of 1 gives black and white pages.</summary>
        public byte[] Save(int first, int last, int colorDepth)
        {
            foreach (var g in _graphics) g.Dispose();
            last = last <= 0 || last > _pages.Count ? _pages.Count : last;
            first = Math.Max(1, Math.Min(first, last));
            var codec = ImageCodecInfo.GetImageEncoders().First(c => c.FormatID == ImageFormat.Tiff.Guid);
            using (var ms = new MemoryStream())
            {
                if (colorDepth == 1)
                    Bitonal(_pages.Skip(first - 1).Take(last - first + 1).ToList(), ms);
                else if (first == last)
                {
                    _pages[first - 1].Save(ms, ImageFormat.Tiff);
                }
                else
                {
                    var p = new EncoderParameters(1);
                    p.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, (long)EncoderValue.MultiFrame);
                    _pages[first - 1].Save(ms, codec, p);
                    p.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, (long)EncoderValue.FrameDimensionPage);
                    for (var i = first; i < last; i++) _pages[first - 1].SaveAdd(_pages[i], p);
                    p.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, (long)EncoderValue.Flush);
                    _pages[first - 1].SaveAdd(p);
                }
                foreach (var b in _pages) b.Dispose();
                return ms.ToArray();
            }
        }

        /// <summary>Black and white pages as a CCITT group 4 TIFF (LibTiff.Net: libgdiplus writes no 1-bit TIFF).</summary>
        private static void Bitonal(List<Bitmap> pages, Stream output)
        {
            using (var tiff = BitMiracle.LibTiff.Classic.Tiff.ClientOpen("page", "w", output, new BitMiracle.LibTiff.Classic.TiffStream()))
            {
                foreach (var page in pages)
                {
                    var rect = new Rectangle(0, 0, page.Width, page.Height);
                    var src = page.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
                    var rgb = new byte[src.Stride * page.Height];
                    System.Runtime.InteropServices.Marshal.Copy(src.Scan0, rgb, 0, rgb.Length);
                    page.UnlockBits(src);
                    tiff.SetField(TiffTag.IMAGEWIDTH, page.Width);
                    tiff.SetField(TiffTag.IMAGELENGTH, page.Height);
                    tiff.SetField(TiffTag.BITSPERSAMPLE, 1);
                    tiff.SetField(TiffTag.SAMPLESPERPIXEL, 1);
                    tiff.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISWHITE);
                    tiff.SetField(TiffTag.COMPRESSION, Compression.CCITTFAX4);
                    tiff.SetField(TiffTag.ROWSPERSTRIP, page.Height);
                    tiff.SetField(TiffTag.XRESOLUTION, (double)page.HorizontalResolution);
                    tiff.SetField(TiffTag.YRESOLUTION, (double)page.VerticalResolution);
                    tiff.SetField(TiffTag.RESOLUTIONUNIT, ResUnit.INCH);
                    if (pages.Count > 1) tiff.SetField(TiffTag.SUBFILETYPE, FileType.PAGE);
                    var row = new byte[(page.Width + 7) / 8];
                    for (var y = 0; y < page.Height; y++)
                    {
                        Array.Clear(row, 0, row.Length);
                        for (var x = 0; x < page.Width; x++)
                        {
                            var o = y * src.Stride + x * 3;
                            if (rgb[o] + rgb[o + 1] + rgb[o + 2] < 384) row[x / 8] |= (byte)(0x80 >> (x % 8));
                        }
                        tiff.WriteScanline(row, y);
                    }
                    tiff.WriteDirectory();
                }
            }
        }
    }

    /// <summary>Fonts for PDFsharp from the machine's font folders: sans, serif and mono faces, regular and bold.</summary>
    internal sealed class SystemFontResolver : IFontResolver
    {
        private static readonly string[] Folders = { "/usr/share/fonts/truetype/dejavu", Environment.GetFolderPath(Environment.SpecialFolder.Fonts) };
        private static readonly Dictionary<string, string[]> Faces = new Dictionary<string, string[]>
        {
            { "sans", new[] { "DejaVuSans.ttf", "arial.ttf" } }, { "sans-bold", new[] { "DejaVuSans-Bold.ttf", "arialbd.ttf" } },
            { "serif", new[] { "DejaVuSerif.ttf", "times.ttf" } }, { "serif-bold", new[] { "DejaVuSerif-Bold.ttf", "timesbd.ttf" } },
            { "mono", new[] { "DejaVuSansMono.ttf", "cour.ttf" } }, { "mono-bold", new[] { "DejaVuSansMono-Bold.ttf", "courbd.ttf" } },
        };

        public FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic)
        {
            var f = familyName.ToLowerInvariant();
            var kind = f.Contains("courier") || f.Contains("mono") || f.Contains("consol") ? "mono" : f.Contains("times") || f.Contains("serif") && !f.Contains("sans") ? "serif" : "sans";
            return new FontResolverInfo(kind + (isBold ? "-bold" : ""));
        }

        public byte[] GetFont(string faceName)
        {
            foreach (var folder in Folders.Where(d => !string.IsNullOrEmpty(d)))
                foreach (var file in Faces[faceName])
                    if (File.Exists(Path.Combine(folder, file))) return File.ReadAllBytes(Path.Combine(folder, file));
            throw new FileNotFoundException("No font file for " + faceName);
        }
    }

    /// <summary>Lays the body of a report out on pages: text boxes and tablixes by their Top, items below a grown item moved down.</summary>
    internal sealed class RdlcRenderer
    {
        private readonly RdlcReport _report;
        private readonly Dictionary<string, object> _parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, List<Dictionary<string, object>>> _rows = new Dictionary<string, List<Dictionary<string, object>>>(StringComparer.OrdinalIgnoreCase);
        private readonly Canvas _canvas;
        private readonly double _contentHeight;
        private readonly DateTime _executionTime = DateTime.Now;

        /// <summary>
        /// Only PDF and IMAGE are rendered in this stub, where ReportViewer also renders Excel and
        /// Word. The warnings list is never added to here, while ReportViewer returns its rendering
        /// warnings through it.
        /// </summary>
        public static byte[] Render(RdlcReport report, Dictionary<string, string> parameters, Dictionary<string, object> data, string format, string deviceInfo,
            List<Warning> warnings, out string mimeType, out string extension)
        {
            var device = string.IsNullOrEmpty(deviceInfo) ? new XElement("DeviceInfo") : XElement.Parse(deviceInfo);
            Func<string, string> info = n => RdlcReport.Child(device, n)?.Value;
            switch ((format ?? "").ToUpperInvariant())
            {
                case "PDF":
                    {
                        // The device info is ignored for PDF in this stub; ReportViewer takes page
                        // size, margins and page range for PDF from it.
                        var canvas = new PdfCanvas(report.PageWidth, report.PageHeight);
                        new RdlcRenderer(report, parameters, data, canvas, warnings).RenderBody();
                        mimeType = "application/pdf"; extension = "pdf";
                        return canvas.Save();
                    }
                case "IMAGE":
                    {
                        var dpiX = float.Parse(info("DpiX") ?? "96", CultureInfo.InvariantCulture);
                        var dpiY = float.Parse(info("DpiY") ?? "96", CultureInfo.InvariantCulture);
                        var canvas = new ImageCanvas(report.PageWidth, report.PageHeight, dpiX, dpiY);
                        new RdlcRenderer(report, parameters, data, canvas, warnings).RenderBody();
                        // IMAGE output is always TIFF here, whereas ReportViewer picks BMP, EMF,
                        // GIF, JPEG, PNG or TIFF by the OutputFormat device info and uses TIFF
                        // only when none is given.
                        mimeType = "image/tiff"; extension = "tif";
                        // EndPage defaults to the last page here, so with no device info every
                        // page is rendered; ReportViewer's EndPage defaults to StartPage, which
                        // gives one page. Any ColorDepth other than 1 gives 24-bit pages here,
                        // while ReportViewer also honours 4, 8 and 32.
                        return canvas.Save(int.Parse(info("StartPage") ?? "1"), int.Parse(info("EndPage") ?? "0"), int.Parse(info("ColorDepth") ?? "24"));
                    }
                default:
                    throw new NotSupportedException($"The rendering extension '{format}' is not supported.");
            }
        }

        private RdlcRenderer(RdlcReport report, Dictionary<string, string> parameters, Dictionary<string, object> data, Canvas canvas, List<Warning> warnings)
        {
            _report = report;
            _canvas = canvas;
            _contentHeight = report.PageHeight - report.TopMargin - report.BottomMargin;
            foreach (var p in report.Parameters)
            {
                string value;
                if (!parameters.TryGetValue(p.Key, out value)) value = p.Value.DefaultValue;
                // Processing errors are thrown here as plain InvalidOperationException;
                // ReportViewer wraps them in a LocalProcessingException.
                if (value == null && !p.Value.Nullable) throw new InvalidOperationException($"The '{p.Key}' parameter is missing a value");
                _parameters[p.Key] = value == null ? null : Convert(p.Key, p.Value.DataType, value);
            }
            foreach (var ds in report.DataSets)
            {
                if (!data.TryGetValue(ds.Key, out var value))
                    throw new InvalidOperationException($"A data source instance has not been supplied for the data source '{ds.Key}'.");
                _rows[ds.Key] = Rows(value, ds.Value);
            }
        }

        private static object Convert(string name, string type, string value)
        {
            try
            {
                switch (type)
                {
                    case "Integer": return long.Parse(value, NumberStyles.Any, CultureInfo.CurrentCulture);
                    case "Float": return decimal.Parse(value, NumberStyles.Any, CultureInfo.CurrentCulture);
                    case "DateTime": return DateTime.Parse(value, CultureInfo.CurrentCulture);
                    case "Boolean": return bool.Parse(value);
                    default: return value;
                }
            }
            catch (FormatException)
            {
                throw new InvalidOperationException($"The value provided for the report parameter '{name}' is not valid for its type.");
            }
        }

        /// <summary>Rows of a DataTable, DataView or enumerable of objects, as field name to value.</summary>
        private static List<Dictionary<string, object>> Rows(object value, Dictionary<string, string> fields)
        {
            if (value is DataTable table) value = table.DefaultView;
            var rows = new List<Dictionary<string, object>>();
            var items = value as IEnumerable ?? new[] { value };
            foreach (var item in items)
            {
                var row = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                foreach (var f in fields)
                {
                    object v;
                    if (item is DataRowView drv) v = drv.Row.Table.Columns.Contains(f.Value) ? drv[f.Value] : null;
                    else v = item?.GetType().GetProperty(f.Value, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase)?.GetValue(item);
                    row[f.Key] = v == DBNull.Value ? null : v;
                }
                rows.Add(row);
            }
            return rows;
        }

        private void RenderBody()
        {
            var items = RdlcReport.Elements(_report.Body, "ReportItems").Elements()
                .Select(e => new { E = e, Top = RdlcReport.Size(RdlcReport.Child(e, "Top")?.Value, 0), Height = RdlcReport.Size(RdlcReport.Child(e, "Height")?.Value, 0) })
                .OrderBy(i => i.Top).ToList();
            var grown = new List<Tuple<double, double>>();   // declared bottom, growth
            foreach (var item in items)
            {
                var y = item.Top + grown.Where(g => g.Item1 <= item.Top).Sum(g => g.Item2);
                var left = _report.LeftMargin + RdlcReport.Size(RdlcReport.Child(item.E, "Left")?.Value, 0);
                double end;
                switch (item.E.Name.LocalName)
                {
                    case "Textbox":
                        end = TextBox(item.E, left, y, RdlcReport.Size(RdlcReport.Child(item.E, "Width")?.Value, 0), item.Height, null, null);
                        break;
                    case "Tablix":
                        end = Tablix(item.E, left, y);
                        break;
                    default:
                        // Only Textbox and Tablix items are laid out by this stub; ReportViewer
                        // also draws rectangles, images, lines, charts, subreports and the other
                        // report items.
                        throw new NotSupportedException($"Report item '{item.E.Name.LocalName}' is not supported by this renderer.");
                }
                grown.Add(Tuple.Create(item.Top + item.Height, end - (y + item.Height)));
            }
        }

        /// <summary>Moves a block that would cross the bottom of a page to the top of the next.</summary>
        private double Place(double y, double h)
        {
            var pageTop = Math.Floor(y / _contentHeight) * _contentHeight;
            return y + h > pageTop + _contentHeight && y > pageTop && h <= _contentHeight ? pageTop + _contentHeight : y;
        }

        private int PageOf(double y) => (int)Math.Floor(y / _contentHeight);
        private double PageY(double y) => _report.TopMargin + y - PageOf(y) * _contentHeight;

        /// <summary>
        /// Only font family, size and weight are read here. Italic, colours, background and text
        /// decoration, which ReportViewer draws, are ignored.
        /// </summary>
        private static FontSpec Font(XElement style, FontSpec inherit)
        {
            var f = new FontSpec { Family = inherit?.Family ?? "Arial", Size = inherit?.Size ?? 10, Bold = inherit?.Bold ?? false };
            if (style == null) return f;
            f.Family = RdlcReport.Child(style, "FontFamily")?.Value ?? f.Family;
            f.Size = RdlcReport.Size(RdlcReport.Child(style, "FontSize")?.Value, f.Size);
            var weight = RdlcReport.Child(style, "FontWeight")?.Value;
            if (weight != null) f.Bold = weight == "Bold" || weight == "ExtraBold" || weight == "Heavy" || weight == "SemiBold";
            return f;
        }

        /// <summary>The lines of a text box: its paragraphs, each text run evaluated and formatted.</summary>
        private List<Tuple<string, FontSpec, string>> Paragraphs(XElement box, Dictionary<string, object> row, List<Dictionary<string, object>> scope)
        {
            var boxStyle = RdlcReport.Child(box, "Style");
            var boxFont = Font(boxStyle, null);
            var lines = new List<Tuple<string, FontSpec, string>>();
            var paragraphs = RdlcReport.Elements(box, "Paragraphs", "Paragraph").ToList();
            if (paragraphs.Count == 0 && RdlcReport.Child(box, "Value") != null)
                lines.Add(Tuple.Create(Evaluate(RdlcReport.Child(box, "Value").Value, RdlcReport.Child(boxStyle, "Format")?.Value, row, scope), boxFont, RdlcReport.Child(boxStyle, "TextAlign")?.Value));
            foreach (var p in paragraphs)
            {
                var runs = RdlcReport.Elements(p, "TextRuns", "TextRun").ToList();
                var text = string.Concat(runs.Select(r => Evaluate(RdlcReport.Child(r, "Value")?.Value, RdlcReport.Child(RdlcReport.Child(r, "Style"), "Format")?.Value, row, scope)));
                var font = Font(RdlcReport.Child(runs.FirstOrDefault(), "Style"), boxFont);
                var align = RdlcReport.Child(RdlcReport.Child(p, "Style"), "TextAlign")?.Value ?? RdlcReport.Child(boxStyle, "TextAlign")?.Value;
                lines.Add(Tuple.Create(text, font, align));
            }
            return lines;
        }

        private List<Tuple<string, FontSpec, string>> Wrap(List<Tuple<string, FontSpec, string>> paragraphs, double width)
        {
            var lines = new List<Tuple<string, FontSpec, string>>();
            foreach (var p in paragraphs)
                foreach (var para in p.Item1.Replace("\r\n", "\n").Split('\n'))
                {
                    var line = "";
                    foreach (var word in para.Split(' '))
                    {
                        var candidate = line.Length == 0 ? word : line + " " + word;
                        if (line.Length > 0 && _canvas.Measure(candidate, p.Item2) > width)
                        {
                            lines.Add(Tuple.Create(line, p.Item2, p.Item3));
                            line = word;
                        }
                        else line = candidate;
                    }
                    lines.Add(Tuple.Create(line, p.Item2, p.Item3));
                }
            return lines;
        }

        private double TextHeight(XElement box, double width, Dictionary<string, object> row, List<Dictionary<string, object>> scope)
        {
            var pad = Padding(box);
            return Wrap(Paragraphs(box, row, scope), width - pad[0] - pad[2]).Sum(l => l.Item2.LineHeight) + pad[1] + pad[3];
        }

        private static double[] Padding(XElement box)
        {
            var style = RdlcReport.Child(box, "Style");
            return new[] { "PaddingLeft", "PaddingTop", "PaddingRight", "PaddingBottom" }.Select(n => RdlcReport.Size(RdlcReport.Child(style, n)?.Value, 2)).ToArray();
        }

        /// <summary>Draws a text box at flow position y; returns the flow position of its bottom.</summary>
        private double TextBox(XElement box, double x, double y, double w, double h, Dictionary<string, object> row, List<Dictionary<string, object>> scope)
        {
            var pad = Padding(box);
            var lines = Wrap(Paragraphs(box, row, scope), w - pad[0] - pad[2]);
            var needed = lines.Sum(l => l.Item2.LineHeight) + pad[1] + pad[3];
            if (!string.Equals(RdlcReport.Child(box, "CanGrow")?.Value, "false", StringComparison.OrdinalIgnoreCase)) h = Math.Max(h, needed);
            y = Place(y, h);
            DrawBox(box, x, y, w, h, lines, pad);
            return y + h;
        }

        private void DrawBox(XElement box, double x, double y, double w, double h, List<Tuple<string, FontSpec, string>> lines, double[] pad)
        {
            var page = PageOf(y);
            var top = PageY(y);
            var border = RdlcReport.Elements(box, "Style", "Border", "Style").FirstOrDefault()?.Value;
            if (border != null && border != "None") _canvas.Rect(page, x, top, w, h);
            var ty = top + pad[1];
            foreach (var l in lines)
            {
                var tw = _canvas.Measure(l.Item1, l.Item2);
                var tx = l.Item3 == "Right" ? x + w - pad[2] - tw : l.Item3 == "Center" ? x + (w - tw) / 2 : x + pad[0];
                if (l.Item1.Length > 0) _canvas.Text(page, tx, ty, l.Item1, l.Item2);
                ty += l.Item2.LineHeight;
            }
        }

        /// <summary>A table: header rows once, the details row for each row of its data set, footer rows with totals.</summary>
        private double Tablix(XElement tablix, double x, double y)
        {
            var dataSet = RdlcReport.Child(tablix, "DataSetName")?.Value;
            if (dataSet == null || !_rows.TryGetValue(dataSet, out var rows)) throw new InvalidOperationException($"The tablix '{(string)tablix.Attribute("Name")}' refers to an invalid data set name '{dataSet}'.");
            var widths = RdlcReport.Elements(tablix, "TablixBody", "TablixColumns", "TablixColumn", "Width").Select(w => RdlcReport.Size(w.Value, 72)).ToList();
            var tablixRows = RdlcReport.Elements(tablix, "TablixBody", "TablixRows", "TablixRow").ToList();
            var members = RdlcReport.Elements(tablix, "TablixRowHierarchy", "TablixMembers", "TablixMember").ToList();
            for (var r = 0; r < tablixRows.Count; r++)
            {
                // In this stub, any member with a Group repeats its row once for each data-set
                // row. ReportViewer groups rows by the group expressions and applies sorting and
                // filters, none of which are read here.
                var details = r < members.Count && RdlcReport.Child(members[r], "Group") != null;
                foreach (var row in details ? rows : new List<Dictionary<string, object>> { null })
                    y = TablixRow(tablixRows[r], widths, x, y, row, rows);
            }
            return y;
        }

        private double TablixRow(XElement tablixRow, List<double> widths, double x, double y, Dictionary<string, object> row, List<Dictionary<string, object>> scope)
        {
            var cells = new List<Tuple<XElement, double, double>>();  // text box, x, width
            var col = 0;
            foreach (var cell in RdlcReport.Elements(tablixRow, "TablixCells", "TablixCell"))
            {
                var contents = RdlcReport.Child(cell, "CellContents");
                var span = int.Parse(RdlcReport.Child(contents, "ColSpan")?.Value ?? "1");
                var w = widths.Skip(col).Take(span).Sum();
                var box = RdlcReport.Child(contents, "Textbox");
                if (box != null) cells.Add(Tuple.Create(box, x + widths.Take(col).Sum(), w));
                col += span;
            }
            var h = RdlcReport.Size(RdlcReport.Child(tablixRow, "Height")?.Value, 18);
            h = cells.Select(c => TextHeight(c.Item1, c.Item3, row, scope)).DefaultIfEmpty(h).Max(v => Math.Max(v, h));
            y = Place(y, h);
            foreach (var c in cells)
            {
                var pad = Padding(c.Item1);
                DrawBox(c.Item1, c.Item2, y, c.Item3, h, Wrap(Paragraphs(c.Item1, row, scope), c.Item3 - pad[0] - pad[2]), pad);
            }
            return y + h;
        }

        // Expressions: terms joined by '&': "text", Parameters!P.Value, Fields!F.Value, Globals!ExecutionTime,
        // vbCrLf, Sum/Count/First(Fields!F.Value[, "DataSet"]) and CountRows(["DataSet"]).
        private string Evaluate(string expression, string format, Dictionary<string, object> row, List<Dictionary<string, object>> scope)
        {
            if (expression == null) return "";
            if (!expression.StartsWith("=")) return expression;
            var terms = Split(expression.Substring(1), '&');
            if (terms.Count == 1) return Format(Term(terms[0], row, scope), format);
            return string.Concat(terms.Select(t => Format(Term(t, row, scope), null)));
        }

        private static string Format(object value, string format)
        {
            if (value == null) return "";
            if (format != null && value is IFormattable f) return f.ToString(format, CultureInfo.CurrentCulture);
            return value.ToString();
        }

        private static List<string> Split(string s, char separator)
        {
            var parts = new List<string>();
            var depth = 0; var quoted = false; var start = 0;
            for (var i = 0; i < s.Length; i++)
            {
                var c = s[i];
                if (c == '"') quoted = !quoted;
                else if (!quoted && c == '(') depth++;
                else if (!quoted && c == ')') depth--;
                else if (!quoted && depth == 0 && c == separator) { parts.Add(s.Substring(start, i - start).Trim()); start = i + 1; }
            }
            parts.Add(s.Substring(start).Trim());
            return parts;
        }

        private object Term(string t, Dictionary<string, object> row, List<Dictionary<string, object>> scope)
        {
            if (t.StartsWith("\"") && t.EndsWith("\"") && t.Length >= 2) return t.Substring(1, t.Length - 2).Replace("\"\"", "\"");
            if (t == "vbCrLf") return "\n";
            if (t == "Globals!ExecutionTime") return _executionTime;
            if (t.StartsWith("Parameters!") && t.EndsWith(".Value"))
            {
                var name = t.Substring(11, t.Length - 17);
                if (!_parameters.TryGetValue(name, out var v)) throw new InvalidOperationException($"The expression '{t}' refers to a non-existing report parameter '{name}'.");
                return v;
            }
            if (t.StartsWith("Fields!") && t.EndsWith(".Value"))
            {
                var name = t.Substring(7, t.Length - 13);
                var r = row ?? (scope ?? SingleDataSet()).FirstOrDefault();
                if (r == null) return null;
                if (!r.TryGetValue(name, out var v)) throw new InvalidOperationException($"The expression '{t}' refers to the field '{name}', which the data set does not hold.");
                return v;
            }
            var open = t.IndexOf('(');
            if (open > 0 && t.EndsWith(")"))
            {
                var function = t.Substring(0, open);
                var args = Split(t.Substring(open + 1, t.Length - open - 2), ',');
                var last = args[args.Count - 1];
                var rows = scope ?? SingleDataSet();
                if (last.StartsWith("\"")) { rows = _rows[last.Trim('"')]; args.RemoveAt(args.Count - 1); }
                if (function == "CountRows") return rows.Count;
                var values = rows.Select(r => Term(args[0], r, rows)).ToList();
                switch (function)
                {
                    case "Sum": return values.Where(v => v != null).Sum(v => System.Convert.ToDecimal(v));
                    case "Count": return values.Count(v => v != null);
                    case "First": return values.FirstOrDefault();
                }
            }
            // Any expression form not listed above throws here, whereas ReportViewer evaluates
            // Visual Basic expressions in general, including more aggregates such as Avg, Min and
            // Max.
            throw new InvalidOperationException($"The expression '{t}' is not supported by this renderer.");
        }

        private List<Dictionary<string, object>> SingleDataSet() => _rows.Count == 1 ? _rows.Values.First() : new List<Dictionary<string, object>>();
    }
}
