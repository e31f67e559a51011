/*
 * Holds the record layouts of the X9.37-2003 family as compact text, parses them once into a
 * shared table keyed by record type, and exposes a fixed list of standards that all look records
 * up in that one table. The standards differ only in their flags and abbreviation. IsUCD makes U
 * fields mandatory, the 937w standard treats record 61 as unknown, and ForLevel picks a default
 * standard from level and country. GetRecordDef never returns null: a type missing from the table
 * gets a fresh two-field Unknown layout, which IsKnownRecord and rule evaluation rely on. CSV
 * streams get a parser delegate bound to the standard, while other stream types get none.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace x9View
{
    /// <summary>
    /// One field of a record layout. Length -1 is a variable field whose size is the value of the
    /// field before it. Types: N numeric, NB numeric/blank, A alphabetic, AN alphanumeric, ANS
    /// printable, NBSM MICR characters, D date YYYYMMDD, T time HHMM, B binary. Mandatory: M always,
    /// U in the X9.100-187 (UCD) standards, C conditional.
    /// </summary>
    public class FieldDef
    {
        public string Name;
        /// <summary>
        /// The field length in bytes. A value of -1 marks a variable field, and the Unknown
        /// layout's Data field uses 0.
        /// </summary>
        public int Length;
        public string Type;
        /// <summary>
        /// Holds the first character of the layout's fourth element. IsMandatory reads it, so U
        /// depends on the standard.
        /// </summary>
        public char Mandatory;
        /// <summary>
        /// Null when the layout lists no valid values; otherwise the space-separated codes, for
        /// example ["Y","N"].
        /// </summary>
        public string[] ValidValues;

        /// <summary>
        /// Only type B counts as binary, for example the Digital Signature and Image Data fields of
        /// record 52.
        /// </summary>
        public bool IsBinary { get { return Type == "B"; } }
    }

    public class RecordDef
    {
        public string Type;
        public string Name;
        /// <summary>
        /// The fields are in record order, so field n in rule syntax is Fields[n-1]. Length sums
        /// them: record 01 gives 2+2+1+9+9+8+4+1+18+18+1+2+4+1 = 80, while record 52 has -1 fields,
        /// so its Length is -1.
        /// </summary>
        public FieldDef[] Fields;

        /// <summary>The fixed record length, or -1 when a field is variable.</summary>
        public int Length { get { return Fields.Any(f => f.Length < 0) ? -1 : Fields.Sum(f => f.Length); } }
    }

    /// <summary>
    /// An X9 standard the viewer knows: its abbreviation (as typed after -v and -d), its record
    /// layouts and the standard level it writes into record 01.
    /// </summary>
    public class Standard
    {
        // Record layouts of the DSTU X9.37-2003 family: "type|name|field;field..." with each field
        // "name,length,type,mandatory[,valid values]".
        private static readonly string[] s_layouts =
        {
            "01|File Header|Record Type,2,N,M;Standard Level,2,N,M,01 02 03 20 30 35;Test File Indicator,1,A,M,T P;Immediate Destination Routing Number,9,N,M;Immediate Origin Routing Number,9,N,M;File Creation Date,8,D,M;File Creation Time,4,T,M;Resend Indicator,1,A,M,Y N;Immediate Destination Name,18,AN,C;Immediate Origin Name,18,AN,C;File ID Modifier,1,AN,C;Country Code,2,A,C;User Field,4,ANS,C;Companion Document Indicator,1,AN,C",
            "10|Cash Letter Header|Record Type,2,N,M;Collection Type Indicator,2,N,M,00 01 02 03 04 05 06 10 20;Destination Routing Number,9,N,M;ECE Institution Routing Number,9,N,M;Cash Letter Business Date,8,D,M;Cash Letter Creation Date,8,D,M;Cash Letter Creation Time,4,T,M;Cash Letter Record Type Indicator,1,A,M,N E I F;Cash Letter Documentation Type Indicator,1,AN,U;Cash Letter ID,8,AN,M;Originator Contact Name,14,ANS,C;Originator Contact Phone Number,10,N,C;Fed Work Type,1,AN,C;User Field,2,ANS,C;Reserved,1,ANS,C",
            "20|Bundle Header|Record Type,2,N,M;Collection Type Indicator,2,N,M,00 01 02 03 04 05 06 10 20;Destination Routing Number,9,N,M;ECE Institution Routing Number,9,N,M;Bundle Business Date,8,D,M;Bundle Creation Date,8,D,M;Bundle ID,10,AN,C;Bundle Sequence Number,4,NB,C;Cycle Number,2,AN,C;Return Location Routing Number,9,N,C;User Field,5,ANS,C;Reserved,12,ANS,C",
            "25|Check Detail|Record Type,2,N,M;Auxiliary On-Us,15,NBSM,C;External Processing Code,1,ANS,C;Payor Bank Routing Number,8,N,M;Payor Bank Routing Number Check Digit,1,NBSM,M;On-Us,20,NBSM,C;Item Amount,10,N,M;ECE Institution Item Sequence Number,15,NB,M;Documentation Type Indicator,1,AN,U,A B C D E F G H I J K L M;Return Acceptance Indicator,1,AN,C;MICR Valid Indicator,1,N,C,1 2 3 4;BOFD Indicator,1,A,M,Y N U;Check Detail Record Addendum Count,2,N,M;Correction Indicator,1,N,C,0 1 2 3 4;Archive Type Indicator,1,AN,C",
            "26|Check Detail Addendum A|Record Type,2,N,M;Check Detail Addendum A Record Number,1,N,M;BOFD Routing Number,9,N,M;BOFD Business Date,8,D,M;BOFD Item Sequence Number,15,NB,C;Deposit Account Number at BOFD,18,ANS,C;BOFD Deposit Branch,5,ANS,C;Payee Name,15,ANS,C;Truncation Indicator,1,A,M,Y N;BOFD Conversion Indicator,1,AN,C;BOFD Correction Indicator,1,N,C;User Field,1,ANS,C;Reserved,3,ANS,C",
            "28|Check Detail Addendum C|Record Type,2,N,M;Check Detail Addendum C Record Number,2,N,M;Endorsing Bank Routing Number,9,N,M;Endorsing Bank Endorsement Date,8,D,M;Endorsing Bank Item Sequence Number,15,NB,C;Truncation Indicator,1,A,M,Y N;Endorsing Bank Conversion Indicator,1,AN,C;Endorsing Bank Correction Indicator,1,N,C;Return Reason,1,AN,C;User Field,15,ANS,C;Reserved,25,ANS,C",
            "31|Return|Record Type,2,N,M;Payor Bank Routing Number,8,N,M;Payor Bank Routing Number Check Digit,1,NBSM,M;On-Us Return Record,20,NBSM,C;Item Amount,10,N,M;Return Reason,1,AN,M;Return Record Addendum Count,2,N,M;Return Documentation Type Indicator,1,AN,U;Forward Bundle Date,8,D,C;ECE Institution Item Sequence Number,15,NB,C;External Processing Code,1,ANS,C;Return Notification Indicator,1,N,C;Return Archive Type Indicator,1,AN,C;Reserved,9,ANS,C",
            "50|Image View Detail|Record Type,2,N,M;Image Indicator,1,N,M,0 1 2 3;Image Creator Routing Number,9,N,M;Image Creator Date,8,D,M;Image View Format Indicator,2,N,C;Image View Compression Algorithm Identifier,2,N,C;Image View Data Size,7,N,C;View Side Indicator,1,N,M,0 1;View Descriptor,2,N,M;Digital Signature Indicator,1,N,C,0 1;Digital Signature Method,2,N,C;Security Key Size,5,N,C;Start of Protected Data,7,N,C;Length of Protected Data,7,N,C;Image Recreate Indicator,1,N,C,0 1;User Field,8,ANS,C;Reserved,15,ANS,C",
            "52|Image View Data|Record Type,2,N,M;ECE Institution Routing Number,9,N,M;Bundle Business Date,8,D,M;Cycle Number,2,AN,C;ECE Institution Item Sequence Number,15,NB,M;Security Originator Name,16,ANS,C;Security Authenticator Name,16,ANS,C;Security Key Name,16,ANS,C;Clipping Origin,1,N,C;Clipping Coordinate h1,4,N,C;Clipping Coordinate h2,4,N,C;Clipping Coordinate v1,4,N,C;Clipping Coordinate v2,4,N,C;Length of Image Reference Key,4,N,M;Image Reference Key,-1,ANS,C;Length of Digital Signature,5,N,M;Digital Signature,-1,B,C;Length of Image Data,7,N,M;Image Data,-1,B,C",
            "61|Credit|Record Type,2,N,M;Auxiliary On-Us,15,NBSM,C;External Processing Code,1,ANS,C;Posting Bank Routing Number,9,N,M;On-Us,20,NBSM,C;Item Amount,10,N,M;ECE Institution Item Sequence Number,15,NB,M;Documentation Type Indicator,1,AN,C;Type of Account Code,1,AN,C;Source of Work Code,1,AN,C;Reserved,5,ANS,C",
            "70|Bundle Control|Record Type,2,N,M;Items Within Bundle Count,4,N,M;Bundle Total Amount,12,N,M;MICR Valid Total Amount,12,N,C;Images Within Bundle Count,5,N,C;User Field,20,ANS,C;Reserved,25,ANS,C",
            "90|Cash Letter Control|Record Type,2,N,M;Bundle Count,6,N,M;Items Within Cash Letter Count,8,N,M;Cash Letter Total Amount,14,N,M;Images Within Cash Letter Count,9,N,C;ECE Institution Name,18,ANS,C;Settlement Date,8,D,C;Reserved,15,ANS,C",
            "99|File Control|Record Type,2,N,M;Cash Letter Count,6,N,M;Total Record Count,8,N,M;Total Item Count,8,N,M;File Total Amount,16,N,M;Immediate Origin Contact Name,14,ANS,C;Immediate Origin Contact Phone Number,10,N,C;Reserved,16,ANS,C",
        };

        /// <summary>
        /// Static initializers run in textual order, so s_layouts must stay above this line or it
        /// would still be null here. ToDictionary throws on a duplicate type, which would fail the
        /// whole type initializer.
        /// </summary>
        private static readonly Dictionary<string, RecordDef> s_records = s_layouts.Select(ParseLayout).ToDictionary(r => r.Type);

        /// <summary>
        /// Splits on | into type, name and field list, then splits each field on commas. A fifth
        /// element becomes ValidValues by splitting on spaces.
        /// </summary>
        private static RecordDef ParseLayout(string text)
        {
            string[] parts = text.Split('|');
            return new RecordDef
            {
                Type = parts[0],
                Name = parts[1],
                Fields = parts[2].Split(';').Select(f =>
                {
                    string[] a = f.Split(',');
                    return new FieldDef { Name = a[0], Length = int.Parse(a[1]), Type = a[2], Mandatory = a[3][0], ValidValues = a.Length > 4 ? a[4].Split(' ') : null };
                }).ToArray()
            };
        }

        // A record type the layouts do not hold: its type and the rest of the record as one field.
        private static RecordDef UnknownRecord(string type)
        {
            // A new definition is built on each call, and its Name "Unknown" is what IsKnownRecord
            // tests. With only two fields, rule conditions on such a type can address only fields
            // 1 and 2.
            return new RecordDef { Type = type, Name = "Unknown", Fields = new[] { new FieldDef { Name = "Record Type", Length = 2, Type = "N", Mandatory = 'M' }, new FieldDef { Name = "Data", Length = 0, Type = "ANS", Mandatory = 'C' } } };
        }

        /// <summary>
        /// Position matters: the Default fields below pick entries by index, so reordering this
        /// array changes which standard each default names. The array must also stay above those
        /// fields so it is initialized before them.
        /// </summary>
        private static readonly Standard[] s_all =
        {
            new Standard("937", "DSTU X9.37-2003", "03", false, false, false),
            new Standard("937w61", "Wachovia DSTU X9.37-2003 With 61", "03", false, false, false),
            new Standard("937w", "Wachovia DSTU X9.37-2003 Without 61", "03", false, false, false),
            new Standard("180", "X9.100-180-2006", "20", false, false, false),
            new Standard("cdn", "Canadian X9.100-180-2006", "20", false, false, true),
            new Standard("ucd", "UCD 187", "30", true, false, false),
            new Standard("frb", "UCD FRB", "30", true, true, false),
            new Standard("vpt", "UCD Viewpointe", "30", true, false, false),
            new Standard("ept", "UCD Endpoint", "30", true, false, false),
            new Standard("svpco", "UCD SVPCO", "30", true, false, false),
        };

        public static IEnumerable<Standard> All { get { return s_all; } }

        // The standards a file is opened as when none is given, by the standard level of record 01
        // (Canadian files, country code CA, are opened as the CRD default).
        public static Standard Default937 = s_all[0];
        public static Standard Default180 = s_all[3];
        public static Standard DefaultUCD = s_all[5];
        /// <summary>
        /// Index 4 is the cdn standard, the only entry with IsCanadian set.
        /// </summary>
        public static Standard DefaultCRD = s_all[4];

        public string Abbreviation { get; private set; }
        public string Description { get; private set; }
        /// <summary>The standard level written into field 2 of record 01.</summary>
        public string Level { get; private set; }
        public bool IsUCD { get; private set; }
        /// <summary>
        /// Set only for frb; all the UCD variants share level 30.
        /// </summary>
        public bool IsFRB { get; private set; }
        public bool IsCanadian { get; private set; }

        /// <summary>
        /// Private, so the array above is the complete set of standards.
        /// </summary>
        private Standard(string abbreviation, string description, string level, bool isUCD, bool isFRB, bool isCanadian)
        {
            Abbreviation = abbreviation;
            Description = description;
            Level = level;
            IsUCD = isUCD;
            IsFRB = isFRB;
            IsCanadian = isCanadian;
        }

        public static Standard Find(string abbreviation)
        {
            // An exact, case-sensitive match that returns null when nothing matches. For example,
            // "ucd" finds UCD 187 but "UCD" finds nothing.
            return s_all.FirstOrDefault(s => s.Abbreviation == abbreviation);
        }

        /// <summary>
        /// The default standard for a record 01 standard level and country code.
        /// </summary>
        internal static Standard ForLevel(string level, string country)
        {
            // Country is tested first, so a CA file at level 30 still opens as cdn.
            if (country == "CA") return DefaultCRD;
            switch (level)
            {
                case "20": return Default180;
                case "30":
                case "35": return DefaultUCD;
                // Any other level, including 01, 02, 03 and an empty string, falls back to 937.
                default: return Default937;
            }
        }

        public RecordDef GetRecordDef(string type)
        {
            RecordDef def;
            // Record 61 is a credit only where the standard has it.
            if (type == "61" && Abbreviation == "937w") return UnknownRecord(type);
            // Every other standard, 937w61 included, gets the shared Credit layout for 61. Types
            // not in the table get a fresh Unknown layout.
            return s_records.TryGetValue(type, out def) ? def : UnknownRecord(type);
        }

        public bool IsKnownRecord(string type)
        {
            // Depends on the Name set by UnknownRecord, so under 937w record 61 reports as
            // unknown.
            return GetRecordDef(type).Name != "Unknown";
        }

        public bool IsMandatory(FieldDef field)
        {
            // U fields count as mandatory only under UCD standards. For example, the Documentation
            // Type Indicator of record 25 is required for ucd but not for 937.
            return field.Mandatory == 'M' || (field.Mandatory == 'U' && IsUCD);
        }

        /// <summary>
        /// A CSV stream carries its fields already split, so it is parsed while it is opened; the
        /// record streams return null and need a Parse pass.
        /// </summary>
        public RecordParser GetParser(ImageFile file)
        {
            // Image and FRB streams return null, so only Csv gets a parser here.
            if (file.StreamType != File_Types.x9StreamType.Csv) return null;
            // The lambda captures this standard, so each CSV row is built against its layouts.
            return cells => BaseRecord.FromCells(this, cells);
        }

        public override string ToString()
        {
            return Description;
        }
    }

    /// <summary>
    /// Builds one record from the already split cells of a CSV row.
    /// </summary>
    public delegate BaseRecord RecordParser(string[] cells);
}
