// Stand-in for the X9.37 reading inside x9plib, the native IRD renderer (not available here).
// Reads the records of an X9.37 file: each record has a 4-byte big-endian length before it, is
// ASCII or EBCDIC (code page 37), and names its type in its first two characters. Record 52
// carries the binary image after its text fields.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace MelsaRia.IRDPrint
{
    internal class X937Record
    {
        public string Type;
        public string Text;
        public byte[] ImageData;

        /// <summary>
        /// Field text by its 1-based start column and length, as the X9.37 layouts give them.
        /// </summary>
        public string Field(int start, int length)
        {
            if (Text.Length < start - 1 + length)
            {
                return Text.Length < start ? "" : Text.Substring(start - 1);
            }
            return Text.Substring(start - 1, length);
        }
    }

    /// <summary>
    /// One check: its detail record (25, or 31 in a return file), addenda and image views.
    /// </summary>
    internal class X937Item
    {
        public int CashLetter;
        public int Bundle;
        public int Number;
        public X937Record Detail;
        public List<X937Record> Addenda = new List<X937Record>();
        public List<X937Record> Views = new List<X937Record>();
        public List<byte[]> Images = new List<byte[]>();

        public bool IsReturn { get { return Detail.Type == "31"; } }
    }

    internal static class X937File
    {
        public static List<X937Record> Read(string path)
        {
            List<X937Record> records = new List<X937Record>();
            byte[] data = File.ReadAllBytes(path);
            Encoding encoding = null;
            int pos = 0;
            while (pos + 4 <= data.Length)
            {
                int length = (data[pos] << 24) | (data[pos + 1] << 16) | (data[pos + 2] << 8) | data[pos + 3];
                pos += 4;
                if (length < 2 || pos + length > data.Length)
                {
                    throw new InvalidDataException("Bad record length at offset " + (pos - 4));
                }
                if (encoding == null)
                {
                    // "01" is 0x30 0x31 in ASCII and 0xF0 0xF1 in EBCDIC.
                    encoding = data[pos] == 0xF0 ? Encoding.GetEncoding(37) : Encoding.ASCII;
                }
                X937Record r = new X937Record();
                r.Type = encoding.GetString(data, pos, 2);
                if (r.Type == "52" && length > 105)
                {
                    // Text fields to column 105, then the key, digital signature and image, each
                    // after its length.
                    int p = pos + 101;
                    int keyLength = Number(encoding.GetString(data, p, 4));
                    p += 4 + keyLength;
                    int signatureLength = Number(encoding.GetString(data, p, 5));
                    p += 5 + signatureLength;
                    int imageLength = Number(encoding.GetString(data, p, 7));
                    p += 7;
                    r.Text = encoding.GetString(data, pos, p - pos);
                    r.ImageData = new byte[Math.Min(imageLength, pos + length - p)];
                    Array.Copy(data, p, r.ImageData, 0, r.ImageData.Length);
                }
                else
                {
                    r.Text = encoding.GetString(data, pos, length);
                }
                records.Add(r);
                pos += length;
            }
            if (records.Count == 0 || records[0].Type != "01")
            {
                throw new InvalidDataException("The file does not start with a file header record (01).");
            }
            return records;
        }

        /// <summary>
        /// Groups the records into items, numbering cash letters and bundles from 1 and items from
        /// 1 within their bundle.
        /// </summary>
        public static List<X937Item> Items(List<X937Record> records)
        {
            List<X937Item> items = new List<X937Item>();
            int cashLetter = 0, bundle = 0, number = 0;
            X937Item item = null;
            foreach (X937Record r in records)
            {
                switch (r.Type)
                {
                    case "10": cashLetter++; bundle = 0; item = null; break;
                    case "20": bundle++; number = 0; item = null; break;
                    case "25":
                    case "31":
                        item = new X937Item { CashLetter = cashLetter, Bundle = bundle, Number = ++number, Detail = r };
                        items.Add(item);
                        break;
                    case "26": case "27": case "28": case "32": case "33": case "34": case "35":
                        if (item != null) item.Addenda.Add(r);
                        break;
                    case "50":
                        if (item != null) item.Views.Add(r);
                        break;
                    case "52":
                        if (item != null && r.ImageData != null) item.Images.Add(r.ImageData);
                        break;
                    case "70": case "90": case "99":
                        item = null;
                        break;
                }
            }
            return items;
        }

        private static int Number(string s)
        {
            int n;
            return int.TryParse(s.Trim(), out n) ? n : 0;
        }
    }
}
