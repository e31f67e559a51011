/*
 * Describes one record field (byte length, type code, mandatory flag, label and SQL type) and
 * converts values between file text, SQL-ready strings and fixed-width export text. Record classes
 * keep static arrays of these objects beside per-instance string arrays. PopulateFromDB turns a
 * reader column into string form, and FormatValue prepares a string for its SQL type.
 * FormatDataForX937, behind ToString and Write, pads or truncates a value to the field's width.
 * The static helpers parse YYYYMMDD dates, HHMM times and implied-two-decimal amounts; all of them
 * except ToX9Money rethrow failures as a plain Exception.
 */
using System;
using System.Data;
using System.Data.SqlClient;

using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.ICL
{
    public class X9SQLField
    {
        /// <summary>
        /// When this is false, FormatDataForX937 returns an empty string for the field. Only the
        /// bool constructor can set it false.
        /// </summary>
        private bool m_bX937Field = true;
        /// <summary>
        /// Stays -1 until a caller sets StartPositionInFile; nothing in this class reads it.
        /// </summary>
        private long m_nStartPositionInFile = -1;
        private int m_nBytes;
        /// <summary>
        /// Both errata members start as -1 and as a copy of the type. FormatDataForX937 reads only
        /// m_nBytes and m_strType.
        /// </summary>
        private int m_nBytes_errata;
        private string m_strType;
        private string m_strType_errata;
        private bool m_bMandatory;
        private string m_strLabel;
        /// <summary>
        /// Internal, so code in this assembly can read the SQL type directly as well as through
        /// DBDataType.
        /// </summary>
        internal SqlDbType m_dbType;

        // default ctor
        public X9SQLField()
        {
            Init();
        }

        /// <summary>
        /// Init sets this to true. Only PopulateFromDB reads it, and only for SmallDateTime
        /// columns.
        /// </summary>
        public bool IsDateOnly { get; set; }

        public bool IsOut { get; set; }

        public bool LateParse { get; set; }

        /// <summary>
        /// For values kept only in the database. Length starts at -1, so such a field needs a real
        /// Length before IsX937Field is turned on; otherwise Substring(0, -1) in FormatDataForX937
        /// throws.
        /// </summary>
        public X9SQLField(bool _X937Field, string _type, bool _mandatory, string _label, SqlDbType _dbType)
        {
            Init();
            m_bX937Field = _X937Field;
            m_dbType = _dbType;
            m_nBytes = -1;
            m_nBytes_errata = -1;
            m_strType = _type;
            m_strType_errata = _type;
            m_bMandatory = _mandatory;
            m_strLabel = _label;
        }

        /// <summary>
        /// For fields laid out in the file: IsX937Field is always true and Length is the byte
        /// count.
        /// </summary>
        public X9SQLField(int _bytes, string _type, bool _mandatory, string _label, SqlDbType _dbType)
        {
            Init();
            m_bX937Field = true;
            m_dbType = _dbType;
            m_nBytes = _bytes;
            m_nBytes_errata = -1;
            m_strType = _type;
            m_strType_errata = _type;
            m_bMandatory = _mandatory;
            m_strLabel = _label;
        }

        // date in YYYYMMDD format
        internal static DateTime ToDateTime(string strDay)
        {
            // Passes false for bOkIfEmpty, so an empty or malformed value throws from the overload
            // below instead of giving null.
            DateTime? dtResult = ToDateTime(strDay, false);
            if (null == dtResult)
            {
                return new DateTime(1900, 1, 1, 0, 0, 0, 0);
            }
            return dtResult.Value;
        }

        /// <summary>
        /// Splits YYYYMMDD into characters 0–3, 4–5 and 6–7. With bOkIfEmpty true, a null or empty
        /// value returns null. Otherwise a length other than 8, a null string, non-digits or an
        /// impossible month or day throws, and the catch rethrows it with the input appended.
        /// </summary>
        internal static DateTime? ToDateTime(string strDay, bool bOkIfEmpty)
        {
            DateTime? dtReturn = null;
            try
            {
                string strTest = strDay;
                if (bOkIfEmpty && String.IsNullOrEmpty(strTest))
                {
                    return null;
                }
                if (strTest.Length != 8)
                {
                    throw new System.Exception("Input string is not in YYYYMMDD format");
                }
                int nYear = Convert.ToInt32(strTest.Substring(0, 4));
                int nMonth = Convert.ToInt32(strTest.Substring(4, 2));
                int nDay = Convert.ToInt32(strTest.Substring(6, 2));
                dtReturn = new DateTime(nYear, nMonth, nDay, 0, 0, 0);
            }
            catch (Exception e)
            {
                throw new System.Exception("(ToDateTime) " + e.Message + "   " + strDay);
            }
            return dtReturn;
        }

        // money (in XXXXXXDDD format)
        public static string ToX9Money(string str)
        {
            string strResult = str;
            try
            {
                // A value with a point becomes whole cents: "12.34" gives 1234 and "5.5" gives
                // 550. A value without a point is returned as it stands. Null input or an amount
                // that cannot be parsed makes the catch return "0".
                if (str.Contains("."))
                {
                    // The point is read as the decimal point in any culture. Convert.ToInt64 rounds
                    // to the nearest integer, so a third decimal place is rounded away. For
                    // example, "1.005" times 100 is 100.5, which rounds to 100.
                    strResult = Convert.ToInt64(Convert.ToDecimal(str, System.Globalization.CultureInfo.InvariantCulture) * 100).ToString();
                }
                else
                {
                    strResult = str;
                }
            }
            catch
            {
                strResult = "0";
            }
            return strResult;
        }

        // store date in YYYYMMDD format
        public static string ToYYYYMMDD(DateTime dt)
        {
            string strReturn = "";
            try
            {
                strReturn = dt.ToString("yyyyMMdd");
            }
            catch (Exception e)
            {
                throw new System.Exception("(ToYYYYMMDD)  -  " + e.Message);
            }
            return strReturn;
        }

        public static string ToYYYYMMDD(string strDate)
        {
            string strReturn = "";
            try
            {
                // An eight-character value that IsInteger accepts is returned unchanged as
                // YYYYMMDD. Anything else is parsed by Convert.ToDateTime under the current
                // culture and reformatted, and a parse failure is rethrown with the helper's name.
                if (strDate.IsInteger() && strDate.Length == 8)
                {
                    strReturn = strDate;
                }
                if (strReturn == "")
                {
                    strReturn = ToYYYYMMDD(Convert.ToDateTime(strDate));
                }
            }
            catch (Exception e)
            {
                throw new System.Exception("(ToYYYYMMDD)  -  " + e.Message);
            }
            return strReturn;
        }

        internal static DateTime ToDateTime(string strDay, string strTime)
        {
            DateTime dtReturn = new DateTime(1900, 1, 1, 0, 0, 0, 0);
            try
            {
                // Needs at least twelve characters: YYYYMMDD from strDay followed by HHMM from
                // strTime. For example, a time of "0930" gives hour 9 and minute 30, and seconds
                // are always zero.
                string strTest = strDay + strTime;
                int nYear = Convert.ToInt32(strTest.Substring(0, 4));
                int nMonth = Convert.ToInt32(strTest.Substring(4, 2));
                int nDay = Convert.ToInt32(strTest.Substring(6, 2));
                int nHour = Convert.ToInt32(strTest.Substring(8, 2));
                int nMinute = Convert.ToInt32(strTest.Substring(10, 2));
                dtReturn = new DateTime(nYear, nMonth, nDay, nHour, nMinute, 0);
            }
            catch (Exception e)
            {
                throw new System.Exception("(ToDateTime)  -  " + e.Message);
            }
            return dtReturn;
        }

        internal static int ToTimeInt(string strTime)
        {
            int nReturn = -1;
            try
            {
                int nHour = Convert.ToInt32(strTime.Substring(0, 2));
                int nMinute = Convert.ToInt32(strTime.Substring(2, 2));
                // Gives seconds since midnight: "0930" yields 3600*9 + 60*30 = 34200. A string
                // shorter than four characters throws and is rethrown with the helper's name.
                nReturn = (3600 * nHour) + (60 * nMinute);
            }
            catch (Exception e)
            {
                throw new System.Exception("(ToTimeInt)  -  " + e.Message);
            }
            return nReturn;
        }

        internal static decimal ToDecimal(string strFld)
        {
            decimal decResult = Convert.ToDecimal(-999.99);
            try
            {
                // Reads the text as an implied two-decimal amount, so "1234" becomes 12.34, the
                // reverse of ToX9Money. Convert.ToDecimal uses the current culture here.
                decResult = (Convert.ToDecimal(strFld) / 100);
            }
            catch (Exception e)
            {
                throw new System.Exception("(StringToDecimal)  -  " + e.Message);
            }
            return decResult;
        }

        internal static int ToInt(string strFld)
        {
            int intResult = -999;
            try
            {
                // Non-integer or out-of-range text is rethrown with the helper's name.
                intResult = Convert.ToInt32(strFld);
            }
            catch (Exception e)
            {
                throw new System.Exception("(StringToInt)  -  " + e.Message);
            }
            return intResult;
        }

        internal static string FormatValue(string strVal, SqlDbType eType)
        {
            // This copy is taken before the trim. Types with no case below, such as VarChar and
            // Int, therefore come back untrimmed, while Bit and the converted types use the
            // trimmed value.
            string strFormattedVal = strVal;
            // Empty input is returned as it is; whitespace-only input becomes empty after the trim
            // below.
            if (strVal == string.Empty && eType != SqlDbType.VarChar)
            {
                return strFormattedVal;
            }

            // need to work on strings so trim it first
            strVal = strVal.Trim();
            if (strVal == "")
            {
                return strVal;
            }

            switch (eType)
            {
            case SqlDbType.Decimal:
            case SqlDbType.Money:
                // Implied-decimal text becomes a decimal and is then formatted in the current
                // culture, so "1234" gives "12.34" where the point is the decimal separator.
                strFormattedVal = ToDecimal(strVal).ToString();
                break;
            case SqlDbType.SmallDateTime:
                if (strVal.Trim().Length == 8)
                {
                    string str = strVal;
                    // A real YYYYMMDD never has "20" in positions 4–5, because months stop at 12.
                    // A value that does have it is taken as four characters followed by a year
                    // starting with 20, and its halves are swapped to put the year first.
                    if (str.Substring(4, 2) == "20")
                    {
                        strVal = str.Substring(4, 4) + str.Substring(0, 4);
                    }
                }
                // All zeros means no date and becomes empty. Any other value must parse as
                // YYYYMMDD or ToDateTime throws, and the result is DateTime.ToString() in the
                // current culture.
                if (strVal == "00000000" || strVal == "")
                {
                    strFormattedVal = "";
                }
                else
                {
                    strFormattedVal = ToDateTime(strVal).ToString();
                }
                break;
            case SqlDbType.Bit:
                strFormattedVal = strVal;
                break;
            case SqlDbType.BigInt:
                try
                {
                    // Parsing as a 64-bit integer also drops leading zeros, so "000123" gives
                    // "123".
                    strFormattedVal = Convert.ToInt64(strVal).ToString();
                }
                catch (System.Exception e)
                {
                    throw new System.Exception(e.Message + " value:" + strVal);
                }
                break;
            }
            return strFormattedVal;
        }

        public long StartPositionInFile
        {
            get
            {
                return m_nStartPositionInFile;
            }
            set
            {
                m_nStartPositionInFile = value;
            }
        }

        public int Length
        {
            get
            {
                return m_nBytes;
            }
            set
            {
                m_nBytes = value;
            }
        }

        public bool IsX937Field
        {
            get
            {
                return m_bX937Field;
            }
            set
            {
                m_bX937Field = value;
            }
        }

        public SqlDbType DBDataType
        {
            get
            {
                return m_dbType;
            }
        }

        public int Length_Errata
        {
            get
            {
                return m_nBytes_errata;
            }
            set
            {
                m_nBytes_errata = value;
            }
        }

        public string Type
        {
            get
            {
                return m_strType;
            }

        }

        public string Type_Errata
        {
            get
            {
                return m_strType_errata;
            }
            set
            {
                m_strType_errata = value;
            }
        }


        // name of element
        public string Label
        {
            get
            {
                return m_strLabel;
            }
            set
            {
                m_strLabel = value;
            }
        }

        // is this field mandatory
        public bool Mandatory
        {
            get
            {
                return m_bMandatory;
            }
        }

        private void Init()
        {
            IsOut = false;
            // Both constructors call Init first, so every field starts with IsDateOnly true and
            // IsOut and LateParse false.
            IsDateOnly = true;
            LateParse = false;
        }

        public bool PopulateFromDB(SqlDataReader rdr, int nIndex, ref string data)
        {
            bool bRetVal = false;

            try
            {
                // A NULL column returns false and leaves data as it was.
                if (!rdr.IsDBNull(nIndex))
                {
                    string strRaw = rdr[nIndex].ToString();

                    // The reader gives date-only SmallDateTime columns as culture-formatted
                    // date-and-time text, which ToYYYYMMDD parses and cuts to eight digits. With
                    // IsDateOnly off, the full text is kept by the final branch.
                    if (m_dbType == SqlDbType.SmallDateTime && IsDateOnly)
                    {
                        data = ToYYYYMMDD(strRaw);
                    }
                    else if (m_dbType == SqlDbType.Money)
                    {
                        // Money columns read as "12.3400" (in any culture) and become whole cents
                        // ("1234") to match the file's implied-decimal amounts.
                        data = ToX9Money(Convert.ToString(rdr[nIndex], System.Globalization.CultureInfo.InvariantCulture));
                    }
                    else if (m_dbType == SqlDbType.Bit)
                    {
                        // Bit columns read as a bool, so data becomes "True" or "False".
                        data = strRaw;
                    }
                    else
                    {
                        data = strRaw;
                    }

                    bRetVal = true;
                }
            }
            catch (System.Exception)
            {
                // Any failure, including a column index out of range, clears data and returns
                // false.
                data = "";
                bRetVal = false;
            }

            return bRetVal;
        }

        public string ToString(X9SQL.Export.ExportOptions o, string data)
        {
            // Gives the same text that Write emits, without the BinaryWriter length prefix.
            return FormatDataForX937(o, data);
        }

        private string FormatDataForX937(X9SQL.Export.ExportOptions o, string strData)
        {
            string strReturn = "";
            // Null is treated as empty, so it formats as pure padding or as empty output.
            if (strData == null)
            {
                strData = "";
            }
            // Fields built as non-file fields skip the switch and return an empty string.
            if (IsX937Field == true)
            {
                switch (m_strType)
                {
                case "Binary":
                    break;

                case "A":
                case "AB":
                case "B":
                case "S":
                case "AN":
                case "ANS":
                    // Left-justified text: a longer value keeps its first Length characters, and a
                    // shorter one gets trailing spaces. For example, "ABC" in an 18-byte field
                    // becomes "ABC" followed by 15 spaces.
                    if (strData.Length > m_nBytes)
                    {
                        strReturn = strData.Substring(0, m_nBytes);
                    }
                    else if (strData.Length < m_nBytes)
                    {
                        strReturn = strData.PadRight(m_nBytes, ' ');
                    }
                    else
                    {
                        strReturn = strData;
                    }
                    break;

                case "ANS-RIGHT":
                    if (strData.Length > m_nBytes)
                    {
                        strReturn = strData.Substring(0, m_nBytes);
                    }
                    else if (strData.Length < m_nBytes)
                    {
                        // Right-justified instead, so "AB" in a 4-byte field becomes "  AB".
                        strReturn = strData.PadLeft(m_nBytes, ' ');
                    }
                    else
                    {
                        strReturn = strData;
                    }
                    break;

                case "N":
                    string strBuf = strData;
                    // special case if a date
                    if (DBDataType == SqlDbType.SmallDateTime)
                    {
                        // Date text that ToYYYYMMDD cannot handle becomes empty instead of
                        // throwing, and is then padded below.
                        strBuf = "";
                        try
                        {
                            if (strData == null || strData == string.Empty)
                            {
                                strBuf = "";
                            }
                            else
                            {
                                strBuf = ToYYYYMMDD(strData);
                            }
                        }
                        catch (System.Exception)
                        {
                            strBuf = "";
                        }
                    }
                    else
                    {
                        if (DBDataType == SqlDbType.Money)
                        {
                            if (strBuf != string.Empty)
                            {
                                strBuf = ToX9Money(strData);
                            }
                        }
                        // Separators are removed from every non-date numeric value, so "1,234.5"
                        // becomes "12345". Money values pass through ToX9Money first, so "12.3"
                        // becomes "1230".
                        strBuf = strBuf.Replace(".", "");
                        strBuf = strBuf.Replace(",", "");
                    }
                    char chPad = '0';

                    // Only an empty optional field pads with spaces. An empty mandatory field
                    // becomes all zeros, such as "00000000" for an 8-byte date.
                    if (m_bMandatory == false && strBuf == String.Empty)
                    {
                        chPad = ' ';
                    }

                    // A value that is too long keeps its leftmost characters, so "12345" in a
                    // 4-byte field becomes "1234". A short value is zero-filled on the left, so
                    // "930" becomes "0930".
                    if (strBuf.Length > m_nBytes)
                    {
                        strReturn = strBuf.Substring(0, m_nBytes);
                    }
                    else if (strBuf.Length < m_nBytes)
                    {
                        strReturn = strBuf.PadLeft(m_nBytes, chPad);
                    }
                    else
                    {
                        strReturn = strBuf;
                    }
                    break;

                case "NS":
                case "NB":
                    // The value is trimmed first, then left-justified with trailing spaces.
                    string strTrim = strData.Trim();
                    if (strTrim.Length > m_nBytes)
                    {
                        strReturn = strTrim.Substring(0, m_nBytes);
                    }
                    else if (strTrim.Length < m_nBytes)
                    {
                        strReturn = strTrim.PadRight(m_nBytes, ' ');
                    }
                    else
                    {
                        strReturn = strTrim;
                    }
                    break;

                case "NB-CONFIG":
                    string strConfig = strData.Trim();
                    if (strConfig.Length > m_nBytes)
                    {
                        strReturn = strConfig.Substring(0, m_nBytes);
                    }
                    else if (strConfig.Length < m_nBytes)
                    {
                        // This is the only place the options object is dereferenced, so o may be
                        // null for every other type code. NBConfigLeftJustify true pads on the
                        // right; false pads on the left.
                        if (o.NBConfigLeftJustify)
                        {
                            strReturn = strConfig.PadRight(m_nBytes, ' ');
                        }
                        else
                        {
                            strReturn = strConfig.PadLeft(m_nBytes, ' ');
                        }
                    }
                    else
                    {
                        strReturn = strConfig;
                    }
                    break;

                case "NB-LEFT":
                    // Unlike NB, the value is not trimmed before padding, so any leading spaces it
                    // has remain.
                    if (strData.Length > m_nBytes)
                    {
                        strReturn = strData.Substring(0, m_nBytes);
                    }
                    else if (strData.Length < m_nBytes)
                    {
                        strReturn = strData.PadRight(m_nBytes, ' ');
                    }
                    else
                    {
                        strReturn = strData;
                    }
                    break;

                case "NBSM":
                case "NBSMOS":
                    if (strData.Length > m_nBytes)
                    {
                        strReturn = strData.Substring(0, m_nBytes);
                    }
                    else if (strData.Length < m_nBytes)
                    {
                        // Right-justified with spaces, without trimming.
                        strReturn = strData.PadLeft(m_nBytes, ' ');
                    }
                    else
                    {
                        strReturn = strData;
                    }
                    break;

                // HASH and any unrecognized type code produce an empty string.
                case "HASH":
                default:
                    break;
                }
            }
            return strReturn;
        }

        public void Write(System.IO.BinaryWriter wrt, X9SQL.Export.ExportOptions o, string data)
        {
            // BinaryWriter.Write(string) puts a length prefix before the characters, so each field
            // goes out as a length-prefixed string in the writer's encoding.
            wrt.Write(FormatDataForX937(o, data));
        }
    }
}
