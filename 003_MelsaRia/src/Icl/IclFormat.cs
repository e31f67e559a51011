/*
 * Holds one ICL output format's settings and derives values from them: X9Lib enum forms of the
 * encoding and byte-order flags, a base format number from DestinationFormat, and a root file name
 * with its date and time tokens filled in. IclFormatRepository stores each format as a JSON file
 * named after FormatName in the settings' format folder. Save runs Validate before writing, so
 * every saved file has a CreditSequence and trimmed user and version fields. Get reads the file
 * back and fills each empty R01, R10 and R20F4 routing override from DestinationRouting or
 * CreatorRouting.
 */
using MelsaRia.Tools.Extensions;
using MelsaRia.X9Lib;
using System;
using System.IO;
using System.Text.Json;

namespace MelsaRia.Icl
{
    public class IclFormat
    {
        public string FormatName { get; set; } = "Default";
        public int DestinationFormat { get; set; } = 21;
        public string DestinationRouting { get; set; } = "987654320";

        public string CreatorRouting { get; set; } = "123456780";

        public bool IsEbcdic { get; set; } = true;

        public X9CharType EncodingAsEnum { 
            get
            {
                return IsEbcdic ? X9CharType.IOP_FIELD_EBCDIC : X9CharType.IOP_FIELD_ASCII;
            }
        }


        public bool IsMotorola { get; set; } = true;

        public X9ByteOrder ByteOrderAsEnum { get { return IsMotorola ? X9ByteOrder.IOP_MOTOROLA : X9ByteOrder.IOP_INTEL; } }

        /// <summary>
        /// Kept apart from IsMotorola so TIFF image data can use a different byte order from the
        /// record data.
        /// </summary>
        public bool IsTifMotorola { get; set; } = true;

        public X9ByteOrder TifByteOrderAsEnum { get { return IsTifMotorola ? X9ByteOrder.IOP_MOTOROLA : X9ByteOrder.IOP_INTEL; } }

        public string RootFilename { get; set; }

        public bool CreateEof { get; set; }

        public string IclExtension { get; set; } = "dat";
        /// <summary>
        /// Left null here; the repository's Get fills R01F4 from DestinationRouting and R01F5 from
        /// CreatorRouting when the JSON leaves them empty.
        /// </summary>
        public string R01F4_DestinationRouting { get; set; }
        public string R01F5_OriginRouting { get; set; }
        public bool IsTestFile { get; set; } = true;
        public string R01F9_DestinationName { get; set; } = "";

        public string R01F10_OriginName { get; set; } = "";
        public string R01F13_UserField { get; set; } = "";

        public string R01F14_CompanionDocVersion { get; set; } = "1";

        /// <summary>
        /// Also filled by Get when empty: R10F3 from DestinationRouting and R10F4 from
        /// CreatorRouting.
        /// </summary>
        public string R10F3_DestinationRouting { get; set; }
        public string R10F4_ECEInstitutionRouting { get; set; }
        public string R10F11_OriginContactName { get; set; }
        public string R10F12_OriginContactPhone { get; set; }

        public string R10F13_FedWorkType { get; set; } = "C";

        /// <summary>
        /// Unlike R20F4 below, Get gives this no default, so it stays null unless the JSON sets it.
        /// </summary>
        public string R20F10_ReturnRouting { get; set; }

        public string R20F4_ECEInstitutionRouting { get; set; }

        public string R26F3_BOFDRouting { get; set; }

        public string R26F6_BOFDAccount { get; set; } // blank means 0

        public string CreditRouting { get; set; } = "223456780";

        public string CreditAccount { get; set; } = "0";

        public bool IncludeCreditItemInTotals { get; set; }

        public bool IncludeCreditAmountInTotals { get; set; }

        public bool IncludeCreditImageInTotals { get; set; } = true;

        public bool AddCreditImages { get; set; } = true;

        public bool Add26FromCredit { get; set; } = true;

        public bool Add28FromCredit { get; set; } = true;

        public bool IncludeMicrOnCreditImage { get; set; } = true;

        public string CreditSequence { get; set; }

        public string ImageEndsorementType { get; set; } = "Vertical"; // Vertical, Horizontal
        public string ImageEndorsmentFont { get; set; } = "MS Reference Sans Serif";
        public int ImageEndorsmentFontSize { get; set; } = 12;
        public bool AddImageEndorsement { get; set; }

        public bool ImageEndorsementFontBold { get; set; }

        /// <summary>
        /// True for any DestinationFormat above 20, so the default 21 enables it and 20 does not.
        /// </summary>
        public bool IsEnabledCreditRecord
        {
            get
            {
                return this.DestinationFormat > 20;
            }
        }

        public string RemoveRecords { get; set; } = "54";

        public int BundleLimit { get; set; }
        /// <summary>
        /// Reduces DestinationFormat to its offset within a block of 20 by subtracting 20 once and
        /// then up to three more times; for example 85 becomes 65, 45, 25 and then 5, and 21
        /// becomes 1. Codes of 100 or more always give 1, and a result of 0 or less, such as from
        /// 20, is raised to 1.
        /// </summary>
        public int BaseFormat
        {
            get
            {
                int format = this.DestinationFormat;
                //A format code of 20 means full ICL
                //A format code of 40 means adjusted ICL
                //A format code of 60 means BOFD only
                //A format code of 80 means BOFD with images
                //A format code of 120 means full ICL with edit records at the end of each cash letter
                //A format code of 140 means adjusted ICL with edit records at the end of each cash letter
                //A format code of 160 means BOFD ONLY with edit records at the end of each cash letter
                //A format code of 180 means BOFD with images and edit records at the end of each cash letter
                if (format >= 100)
                {
                    return 1;
                }
                format = format - 20;
                if (format > 60)
                {
                    format = format - 20;
                }
                if (format > 40)
                {
                    format = format - 20;
                }
                if (format > 20)
                {
                    format = format - 20;
                }
                if (format <= 0)
                {
                    format = 1;
                }
                return format;
            }
        }

        /// <summary>
        /// Turns null into an empty string and shortens longer values with the Left extension, so
        /// the result is never null.
        /// </summary>
        private string Sanitize(string fieldValue, int maxLength)
        {
            string result = "";

            result = fieldValue;
            if(result == null) { result = ""; }
            if (result.Length > maxLength)
            {
                result = result.Left(maxLength);
            }
            return result;   
        }

        /// <summary>
        /// Throws only when FormatName is empty; otherwise it changes this object in place, giving
        /// CreditSequence a default when empty and cutting R01F13 to 4 and R01F14 to 1 character,
        /// which also turns a null user field into an empty string.
        /// </summary>
        public void Validate()
        {
            if (string.IsNullOrEmpty(FormatName)) { throw new Exception("FormatName is not set"); }

            if (string.IsNullOrEmpty(CreditSequence)) { CreditSequence = "00000001"; }

			R01F13_UserField = Sanitize(R01F13_UserField, 4);

			R01F14_CompanionDocVersion = Sanitize(R01F14_CompanionDocVersion, 1);

		}
        /// <summary>
        /// Takes the date from referenceDay and the hour and minute from endTime, dropping seconds.
        /// When that hour is 0, the time is replaced by the current hour, minute and second in
        /// displayTimeZone, so any end time from 00:00 to 00:59 is treated as unset.
        /// </summary>
        public string FormatRootFilename(DateTime referenceDay, DateTime endTime, TimeZoneInfo displayTimeZone)
        {
            DateTime now = DateTimeEx.NowInTimeZone(displayTimeZone);
            DateTime timeComponent = new DateTime(referenceDay.Year, referenceDay.Month, referenceDay.Day, endTime.Hour, endTime.Minute, 0);
            if (timeComponent.Hour==0)
            {
                timeComponent = new DateTime(timeComponent.Year, timeComponent.Month, timeComponent.Day, now.Hour, now.Minute, now.Second);
            }

            // The root is upper-cased first so tokens match in any case, which upper-cases the
            // rest of the name too. Longer tokens are replaced before the shorter ones they
            // contain: YYYYMMDD before YYYY, HHMMSS before HHMM and MMSS, otherwise NAME_HHMMSS
            // would become NAME_1430SS for an end time of 14:30 instead of NAME_143000.
            string result = RootFilename.ToUpper()
              .Replace("YYYYMMDD", timeComponent.ToString("yyyyMMdd"))
              .Replace("YYYY", timeComponent.ToString("yyyy"))
              .Replace("YYMMDD", timeComponent.ToString("yyMMdd"))
              .Replace("MMDDYY", timeComponent.ToString("MMddyy"))
              .Replace("HHMMSS", timeComponent.ToString("HHmmss"))
             .Replace("HHMM", timeComponent.ToString("HHmm"))
             .Replace("MMSS", timeComponent.ToString("mmss"))
              .Replace("MM_DD", timeComponent.ToString("MM_dd"));
            return result;
        }

    }
    public class IclFormatRepository
    {
        private IclSettings Settings;
        public IclFormatRepository(IclSettings settings)
        {
            Settings = settings;
        }
        public void Save(IclFormat format)
        {
            try
            {
                // Validate runs first so its defaults and trimming end up in the saved JSON, and
                // an empty FormatName fails before any file is touched.
                format.Validate();
                // The name plus .json is the whole file name, so saving under an existing name
                // replaces that file.
                string filePath = Path.Combine(Settings.IclFormatFolder, format.FormatName + ".json");
                string json = JsonSerializer.Serialize(format);
                File.WriteAllText(filePath, json);
            }
            catch (Exception ex)
            {
                // Every failure, the validation error included, is rethrown with the original as
                // the inner exception.
                throw new Exception("Error saving format", ex);
            }
        }

        public IclFormat Get(string formatName)
        {
            IclFormat format = null;
            try
            {
                // A null or empty name loads the format named by Settings.DefaultIclFormat
                // instead.
                if (string.IsNullOrEmpty(formatName)) { formatName = Settings.DefaultIclFormat; }
                string file = File.ReadAllText(Path.Combine(this.Settings.IclFormatFolder, formatName + ".json"));
                format = JsonSerializer.Deserialize<IclFormat>(file);
                // Deserialize gives null for JSON text null; that case and a missing or unreadable
                // file all surface as the Error loading format exception.
                if(format == null) { throw new Exception($"Format {formatName} not found"); }

                // Apply defaults
                format.R01F4_DestinationRouting = DefaultOrOverride(format.DestinationRouting, format.R01F4_DestinationRouting);
                // An override read from JSON wins; an empty one takes the general routing, so
                // these fields are filled whenever DestinationRouting or CreatorRouting is set.
                format.R01F5_OriginRouting = DefaultOrOverride(format.CreatorRouting, format.R01F5_OriginRouting);
              
                format.R10F3_DestinationRouting = DefaultOrOverride(format.DestinationRouting, format.R10F3_DestinationRouting);
                format.R10F4_ECEInstitutionRouting = DefaultOrOverride(format.CreatorRouting, format.R10F4_ECEInstitutionRouting);
              
                format.R20F4_ECEInstitutionRouting = DefaultOrOverride(format.CreatorRouting, format.R20F4_ECEInstitutionRouting);
            }
            catch (Exception ex)
            {
                throw new Exception("Error loading format", ex);
            }

            return format;

        }
        /// <summary>
        /// Null and empty overrides are treated alike; both give defaultValue.
        /// </summary>
        private string DefaultOrOverride(string defaultValue, string overrideValue)
        {
            if(!string.IsNullOrEmpty(overrideValue)) { return overrideValue; }
            return defaultValue;
        }
    }
}
