/*
 * Writes a test X9.37 file byte by byte. Write encodes each record's text in ASCII or EBCDIC code
 * page 37, and a writer closure puts a length prefix, the text and any image bytes into the open
 * file stream. For each item it writes the check record and two addenda. Then, for each side, it
 * writes an image detail record and an image data record carrying Image's TIFF or the caller's
 * front bytes. F fits text into fixed-width fields.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;

namespace MelsaRia.IRDPrint.Tests
{
    /// <summary>
    /// Writes a small X9.37 file: one cash letter, one bundle, checks (two unless told; sequence
    /// numbers 101, 102, ...) with addenda 26/28 and a front and back image (records 50/52; the
    /// fronts made by front(item index) when given); each record after its 4-byte big-endian length.
    /// </summary>
    internal static class X937Maker
    {
        /// <summary>
        /// These are the sequence numbers Write gives the first two items: 101 and 102, each padded
        /// to 15 digits.
        /// </summary>
        public static readonly string[] Sequences = { "000000000000101", "000000000000102" };

        public static string Write(string folder, bool ebcdic = false, int count = 2, Func<int, byte[]> front = null)
        {
            Encoding enc = ebcdic ? Encoding.GetEncoding(37) : Encoding.ASCII;
            // File.Create replaces any earlier two.x9, so a second call into the same folder
            // overwrites the first file.
            string path = Path.Combine(folder, "two.x9");
            using (FileStream fs = File.Create(path))
            {
                Action<string, byte[]> rec = (text, image) =>
                {
                    byte[] t = enc.GetBytes(text);
                    // The prefix counts the text and image bytes but not its own 4 bytes, so an
                    // 80-character record gives 00 00 00 50.
                    int n = t.Length + (image == null ? 0 : image.Length);
                    fs.Write(new[] { (byte)(n >> 24), (byte)(n >> 16), (byte)(n >> 8), (byte)n }, 0, 4);
                    fs.Write(t, 0, t.Length);
                    if (image != null) fs.Write(image, 0, image.Length);
                };
                // With the 4-byte prefix in front, the creation time 1200 sits at file bytes
                // 35-38.
                rec(F("0103T", 5) + "123456780" + "987654321" + "20240102" + "1200" + "N" + F("DEST BANK", 18) + F("ORIGIN BANK", 18) + "A" + "US" + F("", 5), null);
                rec(F("1001123456780987654321202401022024010212001I00000001", 80), null);
                rec(F("2001123456780987654321202401022024010200000000010001", 80), null);
                for (int i = 0; i < count; i++)
                {
                    // For i = 0 this is 000000000000101, and the same value ties together records
                    // 25, 26 and 52 of one item.
                    string seq = (101 + i).ToString("D15");
                    rec("25" + F("", 15) + "1" + "12345678" + "0" + F("" + (1001 + i) + "/", 20, true) + (12345 + i).ToString("D10") + seq + "G" + "9" + "1" + "Y" + "02" + "0" + "B", null);
                    rec(F("261" + "123456780" + "20240102" + seq + F("55501234", 18) + "00001" + F("PAYEE", 15) + "N" + "2" + "0" + " ", 80), null);
                    rec(F("2801" + "987654321" + "20240103" + "000000000009999" + "N2" + "0", 80), null);
                    for (int side = 0; side < 2; side++)
                    {
                        byte[] img = side == 0 && front != null ? front(i) : Image(side == 0 ? "FRONT " + (i + 1) : "BACK " + (i + 1));
                        // The image length is written here and again in record 52, so both must
                        // come from the same img.
                        rec(F("501123456780202401020000" + img.Length.ToString("D7") + side + "00", 80), null);
                        rec("52" + "123456780" + "20240102" + "01" + seq + F("", 48) + "0" + F("", 16) + "0000" + "00000" + img.Length.ToString("D7"), img);
                    }
                }
                // 24691 is 12345 + 12346, the amounts of the two default items.
                rec(F("70" + "0002" + (24691).ToString("D12") + "000000000000" + "0004", 80), null);
                rec(F("90" + "000001" + "00000002" + (24691).ToString("D14") + "000000004", 80), null);
                rec(F("99" + "000001" + "00000010" + "00000002" + (24691).ToString("D16"), 80), null);
            }
            return path;
        }

        private static string F(string s, int n, bool right = false)
        {
            // F("AB", 4) gives "AB  ", and longer text is cut to n characters; with right set,
            // F("1001/", 20, true) gives 15 spaces followed by 1001/.
            return right ? s.PadLeft(n) : s.PadRight(n).Substring(0, n);
        }

        /// <summary>
        /// A 6 x 2.75 inch check side at 100 dpi, as TIFF.
        /// </summary>
        private static byte[] Image(string text)
        {
            using (Bitmap b = new Bitmap(600, 275))
            {
                b.SetResolution(100, 100);
                using (Graphics g = Graphics.FromImage(b))
                {
                    g.Clear(Color.White);
                    g.DrawRectangle(Pens.Black, 2, 2, 595, 270);
                    g.DrawString(text, new Font("DejaVu Sans", 20), Brushes.Black, 40, 40);
                }
                MemoryStream ms = new MemoryStream();
                b.Save(ms, ImageFormat.Tiff);
                return ms.ToArray();
            }
        }
    }
}
