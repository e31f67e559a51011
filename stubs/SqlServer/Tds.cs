// Stands in for SQL Server's TDS wire format (the part Mono's System.Data.SqlClient speaks):
// reading the client's TYPE_INFO and values, writing tokens, column metadata and rows.
using System;
using System.Collections.Generic;
using System.IO;
using System.Numerics;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>A TDS type as sent in TYPE_INFO (by the client for parameters, by us for columns).</summary>
    sealed class TdsType
    {
        public byte Code; public int MaxLen; public byte Prec, Scale; public byte[] Collation;
        public string TvpName; public List<TdsType> TvpCols;

        public bool IsPlp => (MaxLen == 0xFFFF && (Code == 0xA5 || Code == 0xA7 || Code == 0xE7)) || Code == 0xF1;
        public bool IsText => Code == 0xA7 || Code == 0xAF || Code == 0xE7 || Code == 0xEF || Code == 0x23 || Code == 0x63 || Code == 0xF1;

        public static readonly byte[] DefaultCollation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS
        public static TdsType Int(int len) => new TdsType { Code = 0x26, MaxLen = len };
        public static readonly TdsType Bit = new TdsType { Code = 0x68, MaxLen = 1 };
        public static TdsType Float(int len) => new TdsType { Code = 0x6D, MaxLen = len };
        public static readonly TdsType DateTime = new TdsType { Code = 0x6F, MaxLen = 8 };
        public static readonly TdsType Guid = new TdsType { Code = 0x24, MaxLen = 16 };
        public static TdsType Decimal(byte scale) => new TdsType { Code = 0x6A, MaxLen = 17, Prec = 38, Scale = scale };
        public static readonly TdsType NVarCharMax = new TdsType { Code = 0xE7, MaxLen = 0xFFFF, Collation = DefaultCollation };
        public static readonly TdsType VarBinaryMax = new TdsType { Code = 0xA5, MaxLen = 0xFFFF };
        public static readonly TdsType Xml = new TdsType { Code = 0xF1 };
    }

    sealed class TdsReader
    {
        readonly byte[] b; public int Pos;
        public TdsReader(byte[] data, int pos = 0) { b = data; Pos = pos; }
        public bool More => Pos < b.Length;
        public byte U8() => b[Pos++];
        public byte Peek() => b[Pos];
        public ushort U16() { var v = BitConverter.ToUInt16(b, Pos); Pos += 2; return v; }
        public int I32() { var v = BitConverter.ToInt32(b, Pos); Pos += 4; return v; }
        public uint U32() { var v = BitConverter.ToUInt32(b, Pos); Pos += 4; return v; }
        public long I64() { var v = BitConverter.ToInt64(b, Pos); Pos += 8; return v; }
        public byte[] Bytes(int n) { var v = new byte[n]; Array.Copy(b, Pos, v, 0, n); Pos += n; return v; }
        public string Ucs2(int chars) { var s = Encoding.Unicode.GetString(b, Pos, chars * 2); Pos += chars * 2; return s; }
        public string BVarChar() => Ucs2(U8());
        public string UsVarChar() => Ucs2(U16());

        public TdsType TypeInfo()
        {
            var t = new TdsType { Code = U8() };
            switch (t.Code)
            {
                case 0x30: t.MaxLen = 1; break;
                case 0x32: t.MaxLen = 1; break;
                case 0x34: t.MaxLen = 2; break;
                case 0x38: case 0x3A: case 0x3B: case 0x7A: t.MaxLen = 4; break;
                case 0x3C: case 0x3D: case 0x3E: case 0x7F: t.MaxLen = 8; break;
                case 0x1F: break;
                case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: t.MaxLen = U8(); break;
                case 0x37: case 0x3F: case 0x6A: case 0x6C: t.MaxLen = U8(); t.Prec = U8(); t.Scale = U8(); break;
                case 0x28: break;
                case 0x29: case 0x2A: case 0x2B: t.Scale = U8(); break;
                case 0xA5: case 0xAD: t.MaxLen = U16(); break;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: t.MaxLen = U16(); t.Collation = Bytes(5); break;
                case 0x22: t.MaxLen = I32(); break;
                case 0x23: case 0x63: t.MaxLen = I32(); t.Collation = Bytes(5); break;
                case 0x62: t.MaxLen = I32(); break;
                // The schema collection names (database, owning schema, collection) of a typed xml
                // parameter are read and dropped. The stub therefore treats typed xml like untyped
                // xml.
                case 0xF1: if (U8() == 1) { BVarChar(); BVarChar(); UsVarChar(); } break;
                case 0xF3:
                    BVarChar(); BVarChar(); t.TvpName = BVarChar(); t.TvpCols = new List<TdsType>();
                    int n = U16();
                    if (n != 0xFFFF)
                        for (int i = 0; i < n; i++) { U32(); U16(); t.TvpCols.Add(TypeInfo()); BVarChar(); }
                    // The optional TVP tokens are skipped without being applied: the order/unique
                    // hints (3 bytes per entry for 0x10) and the column-ordering list (2 bytes per
                    // entry).
                    for (byte tok; (tok = U8()) != 0;)
                    {
                        int c = U16();
                        Pos += tok == 0x10 ? c * 3 : c * 2;
                    }
                    break;
                default: throw new NotSupportedException("TDS type 0x" + t.Code.ToString("X2"));
            }
            return t;
        }

        static readonly DateTime Base1900 = new DateTime(1900, 1, 1);
        /// <summary>
        /// The collation argument is ignored, so every char, varchar and text value is decoded as
        /// code page 1252. SQL Server instead picks the code page from the LCID held in the
        /// collation's five bytes.
        /// </summary>
        static Encoding Ansi(byte[] coll) => Encoding.GetEncoding(1252);

        public object Value(TdsType t)
        {
            switch (t.Code)
            {
                case 0x1F: return null;
                case 0x30: return U8();
                case 0x32: return U8() != 0;
                case 0x34: return (short)U16();
                case 0x38: return I32();
                case 0x7F: return I64();
                case 0x3B: { var v = BitConverter.ToSingle(b, Pos); Pos += 4; return v; }
                case 0x3E: { var v = BitConverter.ToDouble(b, Pos); Pos += 8; return v; }
                case 0x3C: return Money(8);
                case 0x7A: return Money(4);
                case 0x3D: return DateTimeValue(8);
                case 0x3A: return DateTimeValue(4);
                case 0x26: { int n = U8(); return n == 0 ? null : n == 1 ? U8() : n == 2 ? (short)U16() : n == 4 ? I32() : (object)I64(); }
                case 0x68: { int n = U8(); return n == 0 ? null : (object)(U8() != 0); }
                case 0x6D: { int n = U8(); if (n == 0) return null; if (n == 4) { var v = BitConverter.ToSingle(b, Pos); Pos += 4; return v; } var d = BitConverter.ToDouble(b, Pos); Pos += 8; return d; }
                case 0x6E: { int n = U8(); return n == 0 ? null : Money(n); }
                case 0x6F: { int n = U8(); return n == 0 ? null : DateTimeValue(n); }
                case 0x24: { int n = U8(); return n == 0 ? null : new Guid(Bytes(16)); }
                case 0x37: case 0x3F: case 0x6A: case 0x6C:
                    {
                        int n = U8(); if (n == 0) return null;
                        bool pos = U8() == 1;
                        var mag = new BigInteger(Bytes(n - 1), isUnsigned: true, isBigEndian: false);
                        if (!pos) mag = -mag;
                        return (decimal)mag / (decimal)BigInteger.Pow(10, t.Scale);
                    }
                case 0x28: { int n = U8(); return n == 0 ? null : DateTime.MinValue.AddDays(Days3()); }
                case 0x29: case 0x2A: case 0x2B:
                    {
                        int n = U8(); if (n == 0) return null;
                        int tl = t.Scale <= 2 ? 3 : t.Scale <= 4 ? 4 : 5;
                        long units = 0; for (int i = 0; i < tl; i++) units |= (long)U8() << (8 * i);
                        var time = TimeSpan.FromTicks(units * (long)Math.Pow(10, 7 - t.Scale));
                        if (t.Code == 0x29) return time;
                        var dt = DateTime.MinValue.AddDays(Days3()) + time;
                        if (t.Code == 0x2A) return dt;
                        short off = (short)U16();
                        return new DateTimeOffset(dt.AddMinutes(off), TimeSpan.FromMinutes(off));
                    }
                case 0xA5: case 0xA7: case 0xAD: case 0xAF: case 0xE7: case 0xEF: case 0xF1:
                    {
                        byte[] data;
                        if (t.IsPlp) data = Plp();
                        else { int n = U16(); data = n == 0xFFFF ? null : Bytes(n); }
                        return Decode(t, data);
                    }
                case 0x22: case 0x23: case 0x63:
                    { int n = I32(); return Decode(t, n == -1 ? null : Bytes(n)); }
                case 0x62:
                    { int n = I32(); if (n == 0) return null; var bt = TypeInfoVariant(); return Value(bt); }
                case 0xF3:
                    {
                        var rows = new List<object[]>();
                        while (U8() == 0x01)
                        {
                            var row = new object[t.TvpCols.Count];
                            for (int i = 0; i < row.Length; i++) row[i] = Value(t.TvpCols[i]);
                            rows.Add(row);
                        }
                        return rows;
                    }
            }
            throw new NotSupportedException("TDS type 0x" + t.Code.ToString("X2"));
        }

        /// <summary>
        /// The variant's property bytes (such as precision, scale, collation or max length) are
        /// skipped. The returned type carries only its code, so a decimal variant, for example, is
        /// read with Scale left at zero.
        /// </summary>
        TdsType TypeInfoVariant() { var code = U8(); int props = U8(); Pos += props; return new TdsType { Code = code }; }
        int Days3() { int d = U8() | (U8() << 8) | (U8() << 16); return d; }
        decimal Money(int n) => n == 4 ? I32() / 10000m : (((long)I32() << 32) | U32()) / 10000m;
        object DateTimeValue(int n)
        {
            if (n == 4) { int days = U16(); int mins = U16(); return Base1900.AddDays(days).AddMinutes(mins); }
            int d = I32(); uint ticks = U32();
            return Base1900.AddDays(d).AddMilliseconds(Math.Round(ticks * 10 / 3.0));
        }
        byte[] Plp()
        {
            ulong total = (ulong)I64();
            if (total == ulong.MaxValue) return null;
            var ms = new MemoryStream();
            for (uint c; (c = U32()) != 0;) { ms.Write(b, Pos, (int)c); Pos += (int)c; }
            return ms.ToArray();
        }
        static object Decode(TdsType t, byte[] data)
        {
            if (data == null) return null;
            if (t.Code == 0xE7 || t.Code == 0xEF || t.Code == 0x63 || t.Code == 0xF1)
            {
                var s = Encoding.Unicode.GetString(data);
                return s.Length > 0 && s[0] == '\uFEFF' ? s.Substring(1) : s;
            }
            if (t.Code == 0xA7 || t.Code == 0xAF || t.Code == 0x23) return Ansi(t.Collation).GetString(data);
            return data;
        }
    }

    /// <summary>Builds one response message (tokens) and sends it as TDS packets.</summary>
    sealed class TdsWriter
    {
        readonly MemoryStream ms = new MemoryStream();
        public int Length => (int)ms.Length;
        public void U8(byte v) => ms.WriteByte(v);
        public void U16(int v) { ms.WriteByte((byte)v); ms.WriteByte((byte)(v >> 8)); }
        public void I32(int v) => ms.Write(BitConverter.GetBytes(v));
        public void U32(uint v) => ms.Write(BitConverter.GetBytes(v));
        public void I64(long v) => ms.Write(BitConverter.GetBytes(v));
        public void Bytes(byte[] v) => ms.Write(v);
        public void BVarChar(string s) { s ??= ""; U8((byte)s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
        public void UsVarChar(string s) { s ??= ""; U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

        public void Send(Stream net, byte type = 4, int packetSize = 4096)
        {
            var data = ms.ToArray();
            int pos = 0; byte id = 1;
            do
            {
                int n = Math.Min(packetSize - 8, data.Length - pos);
                var h = new byte[8 + n];
                h[0] = type; h[1] = (byte)(pos + n >= data.Length ? 1 : 0);
                // Bytes 4 and 5 of the header are the SPID, fixed here at 51 for every connection.
                // SQL Server writes the session's own SPID there.
                h[2] = (byte)((n + 8) >> 8); h[3] = (byte)(n + 8); h[4] = 0; h[5] = 51; h[6] = id++;
                Array.Copy(data, pos, h, 8, n);
                net.Write(h, 0, h.Length);
                pos += n;
            } while (pos < data.Length);
            net.Flush();
            ms.SetLength(0);
        }

        // ---- tokens ----
        public void EnvChange(byte type, string nv, string ov)
        {
            var w = new TdsWriter(); w.U8(type); w.BVarChar(nv); w.BVarChar(ov);
            U8(0xE3); U16(w.Length); w.ms.WriteTo(ms);
        }
        public void EnvChangeBytes(byte type, byte[] nv, byte[] ov)
        {
            U8(0xE3); U16(3 + nv.Length + ov.Length); U8(type);
            U8((byte)nv.Length); Bytes(nv); U8((byte)ov.Length); Bytes(ov);
        }
        public void LoginAck()
        {
            // The interface byte, the TDS version bytes, the program name and the version bytes
            // are fixed constants. They are not derived from the login request or from any real
            // server build.
            var w = new TdsWriter(); w.U8(1); w.Bytes(new byte[] { 0x74, 0, 0, 4 }); w.BVarChar("Microsoft SQL Server");
            w.Bytes(new byte[] { 11, 0, 0x08, 0x34 });
            U8(0xAD); U16(w.Length); w.ms.WriteTo(ms);
        }
        public void Error(int number, byte cls, string msg, string proc = "", byte token = 0xAA)
        {
            var w = new TdsWriter(); w.I32(number); w.U8(1); w.U8(cls); w.UsVarChar(msg.Length > 4000 ? msg.Substring(0, 4000) : msg);
            // The server name is a fixed string, and state and line number are always 1. SQL
            // Server reports its own instance name, the real state and the line where the error
            // arose.
            w.BVarChar("SQLSTANDIN"); w.BVarChar(proc); w.I32(1);
            U8(token); U16(w.Length); w.ms.WriteTo(ms);
        }
        public const int DoneMore = 1, DoneError = 2, DoneCount = 0x10, DoneAttn = 0x20;
        public void Done(int status, int curCmd = 0, long count = 0, byte token = 0xFD)
        {
            U8(token); U16(status); U16(curCmd); I64(count);
        }
        public void ReturnStatus(int v) { U8(0x79); I32(v); }
        public void ReturnValue(int ordinal, string name, byte status, TdsType t, object v)
        {
            U8(0xAC); U16(ordinal); BVarChar(name); U8(status); U32(0); U16(0);
            TypeInfo(t); Value(t, v);
        }
        public void ColMetadata(IList<string> names, IList<TdsType> types)
        {
            U8(0x81); U16(names.Count);
            // Every column gets the same flags (nullable among them) and user type 0, whatever the
            // real nullability of its values.
            for (int i = 0; i < names.Count; i++) { U32(0); U16(0x0001 | 0x0008); TypeInfo(types[i]); BVarChar(names[i]); }
        }
        public void Row(IList<TdsType> types, object[] row)
        {
            U8(0xD1);
            for (int i = 0; i < types.Count; i++) Value(types[i], row[i]);
        }

        public void TypeInfo(TdsType t)
        {
            U8(t.Code);
            switch (t.Code)
            {
                case 0x24: case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: U8((byte)t.MaxLen); break;
                case 0x37: case 0x3F: case 0x6A: case 0x6C: U8((byte)t.MaxLen); U8(t.Prec); U8(t.Scale); break;
                case 0x29: case 0x2A: case 0x2B: U8(t.Scale); break;
                case 0xA5: case 0xAD: U16(t.MaxLen); break;
                case 0xA7: case 0xAF: case 0xE7: case 0xEF: U16(t.MaxLen); Bytes(t.Collation ?? TdsType.DefaultCollation); break;
                case 0x22: case 0x23: case 0x63: case 0x62: case 0x28: case 0xF3: case 0x1F:
                    // These types can be read from the client but throw here when a result tries
                    // to use them. SQL Server can return text, ntext, image, sql_variant and date
                    // columns in results.
                    throw new NotSupportedException("returning TDS type 0x" + t.Code.ToString("X2"));
                // Xml columns always go out with the schema-present byte set to zero, so no schema
                // collection is ever reported.
                case 0xF1: U8(0); break;
                default: break; // fixed-length types
            }
        }

        static readonly DateTime Base1900 = new DateTime(1900, 1, 1);

        /// <summary>Writes v (any .NET value) in type t, converting where the types differ.</summary>
        public void Value(TdsType t, object v)
        {
            if (v is DBNull) v = null;
            var inv = System.Globalization.CultureInfo.InvariantCulture;
            switch (t.Code)
            {
                case 0x26:
                    if (v == null) { U8(0); return; }
                    U8((byte)t.MaxLen);
                    long l = v is bool bv ? (bv ? 1 : 0) : Convert.ToInt64(v, inv);
                    if (t.MaxLen == 1) U8((byte)l); else if (t.MaxLen == 2) U16((int)l); else if (t.MaxLen == 4) I32((int)l); else I64(l);
                    return;
                case 0x68:
                    if (v == null) { U8(0); return; }
                    U8(1); U8((byte)(Convert.ToBoolean(v is string s0 && s0.Length == 1 ? (object)(s0 != "0") : v, inv) ? 1 : 0)); return;
                case 0x6D:
                    if (v == null) { U8(0); return; }
                    U8((byte)t.MaxLen);
                    if (t.MaxLen == 4) Bytes(BitConverter.GetBytes(Convert.ToSingle(v, inv))); else Bytes(BitConverter.GetBytes(Convert.ToDouble(v, inv)));
                    return;
                case 0x6E:
                    if (v == null) { U8(0); return; }
                    {
                        long m = (long)Math.Round(Convert.ToDecimal(v, inv) * 10000m);
                        U8((byte)t.MaxLen);
                        if (t.MaxLen == 4) I32((int)m); else { I32((int)(m >> 32)); U32((uint)m); }
                    }
                    return;
                case 0x6F:
                    if (v == null) { U8(0); return; }
                    {
                        var dt = ToDateTime(v);
                        U8((byte)t.MaxLen);
                        if (t.MaxLen == 4) { U16((int)(dt.Date - Base1900).TotalDays); U16((int)dt.TimeOfDay.TotalMinutes); return; }
                        int days = (int)Math.Floor((dt.Date - Base1900).TotalDays);
                        long ticks = (long)Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                        if (ticks >= 25920000) { days++; ticks = 0; }
                        I32(days); U32((uint)ticks);
                    }
                    return;
                case 0x24:
                    if (v == null) { U8(0); return; }
                    U8(16); Bytes((v is Guid g ? g : Guid.Parse(v.ToString())).ToByteArray()); return;
                case 0x37: case 0x3F: case 0x6A: case 0x6C:
                    if (v == null) { U8(0); return; }
                    {
                        decimal d = Convert.ToDecimal(v, inv);
                        var bits = decimal.GetBits(d);
                        int sc = (bits[3] >> 16) & 0xFF;
                        var mag = new BigInteger((uint)bits[0]) | (new BigInteger((uint)bits[1]) << 32) | (new BigInteger((uint)bits[2]) << 64);
                        if (t.Scale >= sc) mag *= BigInteger.Pow(10, t.Scale - sc);
                        else mag = BigInteger.Divide(mag + 5 * BigInteger.Pow(10, sc - t.Scale - 1), BigInteger.Pow(10, sc - t.Scale));
                        int len = t.MaxLen > 0 ? t.MaxLen : 17;
                        var bytes = new byte[len - 1];
                        var mb = mag.ToByteArray(isUnsigned: true, isBigEndian: false);
                        Array.Copy(mb, bytes, Math.Min(mb.Length, bytes.Length));
                        U8((byte)len); U8((byte)(d < 0 ? 0 : 1)); Bytes(bytes);
                    }
                    return;
                case 0x29: case 0x2A: case 0x2B:
                    if (v == null) { U8(0); return; }
                    {
                        int tl = t.Scale <= 2 ? 3 : t.Scale <= 4 ? 4 : 5;
                        DateTime dt = t.Code == 0x29 ? default : ToDateTime(v);
                        TimeSpan tod = t.Code == 0x29 ? (v is TimeSpan ts ? ts : TimeSpan.Parse(v.ToString(), inv)) : dt.TimeOfDay;
                        int len = tl + (t.Code == 0x29 ? 0 : 3) + (t.Code == 0x2B ? 2 : 0);
                        U8((byte)len);
                        long units = tod.Ticks / (long)Math.Pow(10, 7 - t.Scale);
                        for (int i = 0; i < tl; i++) U8((byte)(units >> (8 * i)));
                        if (t.Code != 0x29) Days3((int)(dt.Date - DateTime.MinValue).TotalDays);
                        // The offset is always written as zero, and the time comes from the
                        // value's clock time (DateTimeOffset.DateTime). For example, 10:00 at
                        // +02:00 goes out as 10:00 UTC with offset +00:00. SQL Server sends the
                        // UTC time (08:00) with the original +02:00 offset.
                        if (t.Code == 0x2B) U16(0);
                    }
                    return;
                case 0xA5: case 0xA7: case 0xAD: case 0xAF: case 0xE7: case 0xEF: case 0xF1:
                    {
                        // SQL Server keeps no XML declaration in an xml value (the client reads it as UTF-16).
                        if (t.Code == 0xF1 && v is string xs && xs.StartsWith("<?xml") && xs.IndexOf("?>") > 0) v = xs.Substring(xs.IndexOf("?>") + 2).TrimStart();
                        byte[] data = v == null ? null : Encode(t, v);
                        if (t.IsPlp)
                        {
                            if (data == null) { I64(-1); return; }
                            I64(data.Length);
                            if (data.Length > 0) { U32((uint)data.Length); Bytes(data); }
                            U32(0);
                            return;
                        }
                        if (data == null) { U16(0xFFFF); return; }
                        if (data.Length > t.MaxLen) Array.Resize(ref data, t.MaxLen);
                        U16(data.Length); Bytes(data);
                    }
                    return;
                case 0x30: U8(Convert.ToByte(v ?? 0, inv)); return;
                case 0x32: U8((byte)(Convert.ToBoolean(v ?? false, inv) ? 1 : 0)); return;
                case 0x34: U16(Convert.ToInt16(v ?? 0, inv)); return;
                case 0x38: I32(Convert.ToInt32(v ?? 0, inv)); return;
                case 0x7F: I64(Convert.ToInt64(v ?? 0, inv)); return;
                case 0x3E: Bytes(BitConverter.GetBytes(Convert.ToDouble(v ?? 0, inv))); return;
                case 0x3B: Bytes(BitConverter.GetBytes(Convert.ToSingle(v ?? 0, inv))); return;
            }
            throw new NotSupportedException("returning TDS type 0x" + t.Code.ToString("X2"));
        }

        void Days3(int d) { U8((byte)d); U8((byte)(d >> 8)); U8((byte)(d >> 16)); }

        static DateTime ToDateTime(object v) => v switch
        {
            DateTime d => d,
            DateTimeOffset o => o.DateTime,
            DateOnly d => d.ToDateTime(TimeOnly.MinValue),
            _ => System.DateTime.Parse(v.ToString(), System.Globalization.CultureInfo.InvariantCulture)
        };

        static byte[] Encode(TdsType t, object v)
        {
            if (v is byte[] bytes)
                return t.IsText ? Encoding.Unicode.GetBytes(Convert.ToHexString(bytes)) : bytes;
            string s = v switch
            {
                DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.fff"),
                bool bo => bo ? "1" : "0",
                IFormattable f => f.ToString(null, System.Globalization.CultureInfo.InvariantCulture),
                _ => v.ToString()
            };
            // Code page 1252 is used whatever collation the column declares, the same as on the
            // reading side.
            if (t.Code == 0xA7 || t.Code == 0xAF) return Encoding.GetEncoding(1252).GetBytes(s);
            if (t.Code == 0xA5 || t.Code == 0xAD) return Encoding.UTF8.GetBytes(s);
            return Encoding.Unicode.GetBytes(s);
        }
    }
}
