// Stand-in for x9plib, the native IRD renderer of the print library (not available here).
// PrintRange reads the X9.37 file and, for each item in the range, draws the front and the back
// of its IRD through the library's own outputs (x9TIF, x9Image, x9GDI): the record 52 images scaled
// onto the IRD, the MICR line of record 25 (or 31), the legend, the endorsements of records 26 and
// 28 and of the reconverting bank, VOID, the return notification letter (RNL) and the Canadian
// variant (CRD). Sizes are in inches. Returns the x9Result codes.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using AmpLibNetClasses;
using MelsaRia.IRDPrint.OutputDevices;
using MelsaRia.IRDPrint.x9Out;

namespace MelsaRia.IRDPrint
{
    internal static class x9plib
    {
        private const float IrdWidth = 8.5f;
        private const int MicrFont = 1, OcrFont = 2;
        private static readonly RectangleF ImageArea = new RectangleF(2.5f, 0.25f, 5.75f, 2.5f);

        public static int PrintRange(string source, x9Parameters p, x9PrintRange range)
        {
            if (!File.Exists(source))
            {
                return (int)x9Result.Code.FILE_NOT_FOUND;
            }
            List<X937Item> items;
            try
            {
                items = X937File.Items(X937File.Read(source)).FindAll(i => InRange(i, range));
            }
            catch (Exception e)
            {
                x9Log.LogErrorMessage(e, "Unable to read " + source);
                return (int)x9Result.Code.INVALID_FILE;
            }
            if (items.Count == 0)
            {
                return (int)x9Result.Code.NO_ITEMS;
            }

            float height = (p.nQualified != 0 ? x9Size.QualifiedHeight : x9Size.NonQualifiedHeight).Inches;
            // A letter takes the top two IRD heights of its sheet, so an RNL sheet holds one IRD.
            int nUp = p.bRNL != 0 ? 1 : Math.Max(1, p.nUp);
            try
            {
                // One output per bundle: a TIF output numbers its files by bundle.
                int start = 0;
                while (start < items.Count)
                {
                    int end = start;
                    while (end < items.Count && items[end].CashLetter == items[start].CashLetter && items[end].Bundle == items[start].Bundle)
                    {
                        end++;
                    }
                    int rc = PrintBundle(items.GetRange(start, end - start), p, nUp, height);
                    if (rc != 0)
                    {
                        return rc;
                    }
                    start = end;
                }
            }
            catch (Exception e)
            {
                x9Log.LogErrorMessage(e, "Error printing " + source);
                return (int)x9Result.Code.ERRORPRINTING;
            }
            return 0;
        }

        private static bool InRange(X937Item i, x9PrintRange r)
        {
            bool afterStart = Compare(i, r.startCl, r.startBu, r.startIt) >= 0;
            // An all-zero stop means no end.
            bool noStop = r.stopCl == 0 && r.stopBu == 0 && r.stopIt == 0;
            return afterStart && (noStop || Compare(i, r.stopCl, r.stopBu, r.stopIt) <= 0);
        }

        private static int Compare(X937Item i, int cl, int bu, int it)
        {
            int c = i.CashLetter.CompareTo(cl);
            if (c == 0) c = i.Bundle.CompareTo(bu);
            if (c == 0) c = i.Number.CompareTo(it);
            return c;
        }

        private static x9Out.x9Out OpenOutput(x9Parameters p)
        {
            string key = p.szPrinterName ?? "";
            if (key.StartsWith("TIF "))
            {
                return new x9TIF(key.Substring(4), p.szWorkingDir);
            }
            if (key.StartsWith("GDI "))
            {
                return new x9GDI(key.Substring(4));
            }
            throw new ArgumentException("Unknown output " + key);
        }

        private static int PrintBundle(List<X937Item> items, x9Parameters p, int nUp, float height)
        {
            x9Out.x9Out output = OpenOutput(p);
            bool hasXIP;
            int rc = output.Open(out hasXIP);
            if (rc != 0 && rc != 1 && rc != 200)
            {
                return rc;
            }
            uint jobID;
            output.StartDocument(Path.GetFileName(p.szPrinterName), out jobID);
            output.LoadFont("micr.sfp", MicrFont);
            output.LoadFont("ocra6-9.sfp", OcrFont);
            int[] sides = p.reverseFrontBack != 0 ? new[] { 1, 0 } : new[] { 0, 1 };
            for (int sheet = 0; sheet < items.Count; sheet += nUp)
            {
                foreach (int side in sides)
                {
                    output.StartPage();
                    for (int slot = 0; slot < nUp && sheet + slot < items.Count; slot++)
                    {
                        float y = (p.bRNL != 0 ? 2 : slot) * height;
                        DrawSide(output, items[sheet + slot], side, y, height, p);
                    }
                    output.EndPage();
                }
            }
            output.EndDocument();
            output.Close();
            return 0;
        }

        private static void DrawSide(x9Out.x9Out o, X937Item item, int side, float y, float height, x9Parameters p)
        {
            MicrData m = new MicrData(item);
            o.StartIRD(side, m.Sequence, 0, y, IrdWidth, height);
            o.Reset();
            o.DPI = p.nOutputDPI > 0 ? p.nOutputDPI : 200;

            if (side == 0 && p.bRNL != 0)
            {
                // The letter fills the two IRD heights above the IRD; the output keeps it as the
                // letter page (_L) of the item.
                string letter = WriteLetter(item, m, p, 2 * height);
                o.InputDimensions = new RectangleF(0, 0, IrdWidth, 2 * height);
                o.Bounds = new RectangleF(0, y - 2 * height, IrdWidth, 2 * height);
                o.Image(letter, 0, false);
                File.Delete(letter);
                o.InputDimensions = new RectangleF(0, 0, 0, 0);
            }

            string image = WriteImage(item, side, p.szWorkingDir);
            if (image != null)
            {
                o.Bounds = p.bImagesOnly != 0
                    ? new RectangleF(0.25f, y + 0.25f, IrdWidth - 0.5f, height - 0.5f)
                    : new RectangleF(ImageArea.X, y + ImageArea.Y, ImageArea.Width, ImageArea.Height);
                o.SetScale(ampSCALE.OS_BEST_FIT);
                o.Position = ampPOSITION.Center;
                o.Image(image, 0, side == 0 && p.bVOID != 0);
                File.Delete(image);
            }
            if (p.bImagesOnly == 0)
            {
                if (side == 0)
                {
                    DrawFront(o, m, y, height, p);
                }
                else
                {
                    DrawBack(o, item, m, y, p);
                }
            }
            o.EndIRD();
        }

        private static void DrawFront(x9Out.x9Out o, MicrData m, float y, float height, x9Parameters p)
        {
            // Reconverting bank, date and item sequence number at the left.
            // One line a call, each aligned near: libgdiplus measures text wrongly in inches, so
            // no layout is left to the output.
            o.SetFont(OcrFont);
            string[] left = { "*" + p.szCreatorRouting + "*", FormatDate(p.szCreatorDate), m.Sequence };
            for (int i = 0; i < left.Length; i++)
            {
                o.Bounds = new RectangleF(0.25f, y + 0.3f + i * 0.2f, 2.1f, 0.2f);
                o.Text(left[i], ampALIGNMENT.Near, ampALIGNMENT.Near, ampALIGNMENT.Near, 0);
            }

            o.SetFont(4148, 8, default(ampFONT_ORIENTATION), 0, default(ampFONT_SPACING), default(ampFONT_STROKE), default(ampFONT_STYLE), "", 0);
            o.Bounds = new RectangleF(ImageArea.X, y + ImageArea.Bottom + 0.05f, ImageArea.Width, 0.3f);
            string legend = p.bCRD != 0
                ? "This is a LEGAL COPY of your cheque. You can use it the same way you would use the original cheque."
                : "This is a LEGAL COPY of your check. You can use it the same way you would use the original check.";
            o.Text(legend, ampALIGNMENT.Near, ampALIGNMENT.Near, ampALIGNMENT.Near, 0);

            // The MICR line, field by field at its columns counted from the right edge.
            o.SetFont(MicrFont);
            float micrY = y + height - 0.5f;
            string epc = p.nQualified != 0 ? "2" : m.Epc;
            string transit = p.bCRD != 0 && m.Routing.Length == 9
                ? "A" + m.Routing.Substring(4, 5) + "D" + m.Routing.Substring(1, 3) + "A"
                : "A" + m.Routing + "A";
            MicrField(o, micrY, 1, m.Amount.Length == 0 ? "" : "B" + m.Amount + "B");
            MicrField(o, micrY, 14, m.OnUs);
            MicrField(o, micrY, 33, transit);
            MicrField(o, micrY, 44, epc);
            MicrField(o, micrY, 46, m.AuxOnUs.Length == 0 ? "" : "C" + m.AuxOnUs + "C");
        }

        private static void MicrField(x9Out.x9Out o, float y, int rightColumn, string text)
        {
            if (text.Trim().Length == 0)
            {
                return;
            }
            float x = x9Device.XMicrPosInchesX100(rightColumn + text.Length - 1) / 100f;
            o.Bounds = new RectangleF(x, y, text.Length / 8f + 0.1f, 0.3f);
            o.Text(text, ampALIGNMENT.Near, ampALIGNMENT.Near, ampALIGNMENT.Near, 0);
        }

        private static void DrawBack(x9Out.x9Out o, X937Item item, MicrData m, float y, x9Parameters p)
        {
            o.SetFont(4148, 8, default(ampFONT_ORIENTATION), 0, default(ampFONT_SPACING), default(ampFONT_STROKE), default(ampFONT_STYLE), "", 0);
            o.Bounds = new RectangleF(ImageArea.X, y + ImageArea.Bottom + 0.05f, 4f, 0.25f);
            o.Text("Do not endorse or write below this line", ampALIGNMENT.Near, ampALIGNMENT.Near, ampALIGNMENT.Near, 0);

            // Endorsements run up the left edge: the reconverting bank [ ], then the BOFD > < of
            // record 26 and the endorsing banks * * of records 28.
            List<string> endorsements = new List<string>();
            endorsements.Add("[" + p.szCreatorRouting + "] " + p.szCreatorDate + " " + m.Sequence);
            foreach (X937Record a in item.Addenda)
            {
                if (a.Type == "26")
                {
                    endorsements.Add(">" + a.Field(4, 9) + "< " + a.Field(13, 8) + " " + a.Field(21, 15).Trim());
                }
                else if (a.Type == "28")
                {
                    endorsements.Add("*" + a.Field(5, 9) + "* " + a.Field(14, 8) + " " + a.Field(22, 15).Trim());
                }
            }
            o.Rotation = ampROTATION.Angle90;
            for (int i = 0; i < endorsements.Count && i < 7; i++)
            {
                o.SetFont(OcrFont);
                o.Bounds = new RectangleF(0.25f + i * 0.3f, y + 0.25f, 0.3f, 3f);
                o.Text(endorsements[i], ampALIGNMENT.Near, ampALIGNMENT.Near, ampALIGNMENT.Near, 0);
            }
            o.Rotation = ampROTATION.Angle0;
        }

        /// <summary>
        /// Writes the item's image of the side (view side indicator of record 50: 0 front, 1 back)
        /// to a file in the work folder; null when the item has none.
        /// </summary>
        private static string WriteImage(X937Item item, int side, string workDir)
        {
            int index = -1;
            for (int i = 0; i < item.Views.Count && i < item.Images.Count; i++)
            {
                if (item.Views[i].Field(32, 1) == side.ToString())
                {
                    index = i;
                    break;
                }
            }
            if (index < 0 && side < item.Images.Count)
            {
                index = side;
            }
            if (index < 0)
            {
                return null;
            }
            string path = Path.Combine(workDir, "x9plib_" + Guid.NewGuid().ToString("N") + ".tif");
            File.WriteAllBytes(path, item.Images[index]);
            return path;
        }

        private static string WriteLetter(X937Item item, MicrData m, x9Parameters p, float heightInches)
        {
            const int dpi = 200;
            string path = Path.Combine(p.szWorkingDir, "rnl_" + Guid.NewGuid().ToString("N") + ".tif");
            string reason = item.IsReturn ? item.Detail.Field(42, 1) : "";
            foreach (X937Record a in item.Addenda)
            {
                if (a.Type == "28" && a.Field(40, 1).Trim().Length > 0) reason = a.Field(40, 1);
            }
            string[] lines =
            {
                "RETURN NOTIFICATION",
                "",
                "Date: " + FormatDate(p.szCreatorDate),
                "From: " + p.szCreatorRouting,
                "",
                "The item described below has been returned unpaid" + (reason.Trim().Length > 0 ? " (return reason " + reason.Trim() + ")." : "."),
                "",
                "Payor bank routing: " + m.Routing,
                "Account / on-us: " + m.OnUs.Replace('C', '/').Trim(),
                "Amount: " + FormatAmount(m.Amount),
                "Item sequence number: " + m.Sequence,
                "",
                "The image replacement document of the item is printed below."
            };
            using (Bitmap bmp = new Bitmap((int)(IrdWidth * dpi), (int)(heightInches * dpi)))
            {
                bmp.SetResolution(dpi, dpi);
                using (Graphics g = Graphics.FromImage(bmp))
                using (Font title = new Font("Arial", 14, FontStyle.Bold))
                using (Font body = new Font("Arial", 10))
                {
                    g.Clear(Color.White);
                    float ly = 0.75f * dpi;
                    for (int i = 0; i < lines.Length; i++)
                    {
                        Font f = i == 0 ? title : body;
                        g.DrawString(lines[i], f, Brushes.Black, dpi, ly);
                        ly += f.GetHeight(g) * 1.2f;
                    }
                }
                // Saved through AmpLib, as x9TIF saves its pages, so that the TIF keeps its
                // resolution (System.Drawing on libgdiplus writes none).
                string png = path + ".png";
                bmp.Save(png, ImageFormat.Png);
                IntPtr image = IntPtr.Zero;
                int width = 0, height = 0, page = 0;
                string options = "", key = "";
                if (AmpLibAPI.ampCreateWorkImage(ref image, ref width, ref height) == 0)
                {
                    if (AmpLibAPI.ampLoadImage(ref image, ref png, ref options, ref key, ref page) == 0)
                    {
                        options = "R=" + dpi;
                        AmpLibAPI.ampSaveImage(ref image, ref path, ref options, ref key, ref page);
                    }
                    AmpLibAPI.ampFreeImage(ref image);
                }
                File.Delete(png);
                if (!File.Exists(path))
                {
                    bmp.Save(path, ImageFormat.Tiff);
                }
            }
            return path;
        }

        private static string FormatDate(string yyyyMMdd)
        {
            DateTime d;
            return DateTime.TryParseExact(yyyyMMdd, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out d)
                ? d.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) : yyyyMMdd;
        }

        private static string FormatAmount(string cents)
        {
            long n;
            return long.TryParse(cents, out n) ? (n / 100m).ToString("$#,##0.00", CultureInfo.InvariantCulture) : cents;
        }

        /// <summary>
        /// The MICR fields of a check detail (25) or return (31) record, with the on-us symbol /
        /// and the dash - turned into the MICR font's C and D.
        /// </summary>
        private class MicrData
        {
            public string AuxOnUs = "", Epc = "", Routing, OnUs, Amount, Sequence;

            public MicrData(X937Item item)
            {
                X937Record d = item.Detail;
                if (item.IsReturn)
                {
                    Routing = d.Field(3, 9);
                    OnUs = d.Field(12, 20);
                    Amount = d.Field(32, 10);
                    Sequence = d.Field(54, 15).Trim();
                    Epc = d.Field(69, 1).Trim();
                }
                else
                {
                    AuxOnUs = Micr(d.Field(3, 15));
                    Epc = d.Field(18, 1).Trim();
                    Routing = d.Field(19, 9);
                    OnUs = d.Field(28, 20);
                    Amount = d.Field(48, 10);
                    Sequence = d.Field(58, 15).Trim();
                }
                OnUs = Micr(OnUs);
                Amount = Amount.Trim();
            }

            private static string Micr(string field)
            {
                return field.Trim().Replace('/', 'C').Replace('-', 'D');
            }
        }
    }
}
