using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using ceTe.DynamicPDF;
using ceTe.DynamicPDF.Rasterizer;
using System.Drawing.Imaging;
using MelsaRia.Internal.Extensions;
using System.Xml.Linq;

namespace MelsaRia.X9SQL
{
    internal static class SqlParameterEx
    {
        /// <summary>
        ///  Creates a new SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <returns>a sql parameter</returns>
        public static SqlParameter IDParamAsInt()
        {
            // The parameter goes in and out under the name @nID, so the stored procedure can hand
            // back a new key; it starts as DBNull so nothing is passed on the way in.
            return new SqlParameter("@nID", SqlDbType.Int) { Direction = ParameterDirection.InputOutput, Value = DBNull.Value };
        }
        /// <summary>
        ///  Creates a new SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <returns>a sql parameter</returns>
        public static SqlParameter IDParamAsLong()
        {
            // Same as the int form but sized for bigint keys; the caller must pick the one that
            // matches the procedure's declared type, or the returned value will not cast.
            return new SqlParameter("@nID",SqlDbType.BigInt) { Direction = ParameterDirection.InputOutput, Value = DBNull.Value };
        }
        /// <summary>
        ///  Creates a new SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <returns>a sql parameter</returns>
        public static SqlParameter ErrParam()
        { 
            // Output error code from the procedure, read back after execution; starts as DBNull.
            return new SqlParameter("@nErr", SqlDbType.Int) { Direction = ParameterDirection.InputOutput, Value = DBNull.Value };
        }

        /// <summary>
        /// Always returns three parameters in this order, forward, return and credit item IDs; an
        /// ID with no value is sent as DBNull, never left out.
        /// </summary>
        public static SqlParameter[] GetItemParameters(ItemIdentifier iid)
        {
            var list = new List<SqlParameter>();
            list.Add(CreateAsBigInt("@ItemID", iid.ForwardItemID));
            list.Add(CreateAsBigInt("@ReturnItemID", iid.ReturnItemID));
            list.Add(CreateAsBigInt("@CreditItemID", iid.CreditItemID));
            return list.ToArray();
        }

        /// <summary>
        /// Creates a new bigint SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it.</param>
        /// <returns></returns>
        public static SqlParameter CreateAsBigInt(string param, long? value, ParameterDirection d = ParameterDirection.Input)
        {
            SqlParameter fp = new SqlParameter(param, SqlDbType.BigInt);
            fp.IsNullable = true;
            fp.Direction = d;
            // A null long becomes DBNull, because ADO.NET treats a plain null Value as "parameter
            // not supplied" rather than SQL NULL.
            if (value == null)
                fp.Value = DBNull.Value;
            else
                fp.Value = value;
            return fp;
        }
        /// <summary>
        /// Creates a new money SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it</param>
        /// <returns></returns>
        public static SqlParameter CreateAsMoney(string param, decimal? value, ParameterDirection d = ParameterDirection.Input)
        {
            SqlParameter fp = new SqlParameter(param, SqlDbType.Money);
            fp.IsNullable = true;
            fp.Direction = d;
            if (value == null)
                fp.Value = DBNull.Value;
            else
                fp.Value = value;
            return fp;
        }

        /// <summary>
        /// Creates a new smallint SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it</param>
        /// <returns></returns>
        public static SqlParameter CreateAsSmallInt(string param, int? value)
        {
            try
            {
                // A null value fails both comparisons, so null skips this check and is sent as
                // DBNull. Example: 40000 is above 32767 and is rejected before any parameter is
                // built.
                if ((value > Int16.MaxValue) || (value < Int16.MinValue))
                {
                    Exception ae = new Exception("SmallInt value is too big or too small");
                    throw ae;
                }
                SqlParameter fp = new SqlParameter(param, SqlDbType.SmallInt);
                fp.IsNullable = true;

                if (value == null)
                    fp.Value = DBNull.Value;
                else
                    fp.Value = value;
                return fp;
            }
            catch (Exception ex)
            {
                // The range error is wrapped so the message names the parameter and value, e.g.
                // "@Count=40000."; a null value shows as 0 here.
                System.Exception e = new System.Exception(string.Format("{0}={1}.", param, value.GetValueOrDefault()), ex);
                throw e;
            }
        }

        /// <summary>
        /// Creates a new bit SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it</param>
        /// <returns></returns>
        public static SqlParameter CreateAsBit(string param, bool? value, ParameterDirection d = ParameterDirection.Input)
        {
            SqlParameter fp = new SqlParameter(param, SqlDbType.Bit);
            fp.IsNullable = true;
            fp.Direction = d;
            if (value == null)
                fp.Value = DBNull.Value;
            else
                fp.Value = (value == true ? 1 : 0);
            return fp;
        }

        /// <summary>
        /// Creates a new TinyInt SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it</param>
        /// <returns></returns>
        public static SqlParameter CreateAsTinyInt(string param, int? value, ParameterDirection d = ParameterDirection.Input)
        {
            try
            {
                // Only 0 to 255 fit; for example -1 or 256 throws, wrapped with the parameter name
                // like the smallint form.
                if ((value > 255) || (value < 0))
                {
                    Exception ae = new Exception("TinyInt value must be 0 to 255");
                    throw ae;
                }
                SqlParameter fp = new SqlParameter(param, SqlDbType.TinyInt);
                fp.IsNullable = true;
                fp.Direction = d;
                if (value == null)
                    fp.Value = DBNull.Value;
                else
                    fp.Value = value;
                return fp;
            }
            catch (Exception ex)
            {
                System.Exception e = new System.Exception(string.Format("{0}={1}.", param, value.GetValueOrDefault()), ex);
                throw e;
            }
        }

        /// <summary>
        /// Creates a new datetime SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it</param>
        /// <returns></returns>
        public static SqlParameter CreateAsDateTime(string param, DateTime? value)
        {
            try
            {
                // Any year before 2000 is refused, which also catches DateTime.MinValue sent by
                // callers that never set the date. Null passes and becomes DBNull.
                if (value != null)
                    if (value.Value.Year < 2000)
                    {
                        Exception ae = new Exception("Date value is too early");
                        throw ae;
                    }
                SqlParameter fp = new SqlParameter(param, SqlDbType.DateTime);
                fp.IsNullable = true;
                if (value == null)
                    fp.Value = DBNull.Value;
                else
                    fp.Value = value;
                return fp;
            }
            catch (Exception ex)
            {
                System.Exception e = new System.Exception(string.Format("{0}={1}.", param, value.GetValueOrDefault()), ex);
                throw e;
            }
        }

        /// <summary>
        /// Creates a new int SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it</param>
        /// <returns></returns>
        public static SqlParameter CreateAsInt(string param, int? value, ParameterDirection d = ParameterDirection.Input)
        {
            SqlParameter fp = new SqlParameter(param, SqlDbType.Int);
            fp.IsNullable = true;
            fp.Direction = d;
            if (value == null)
                fp.Value = DBNull.Value;
            else
                fp.Value = value;
            return fp;
        }

        public static SqlParameter CreateAsVarChar(string param, char? value)
        {
            // Fixed size 1, since the value is always a single character turned into a string.
            SqlParameter fp = new SqlParameter(param, SqlDbType.VarChar, 1);
            fp.IsNullable = true;
            if (value == null)
                fp.Value = DBNull.Value;
            else
                fp.Value = value.ToString();
            return fp;
        }

        /// <summary>
        /// Creates a new varchar SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it</param>
        /// <returns></returns>
        public static SqlParameter CreateAsVarChar(string param, string value, int maxlen, ParameterDirection d = ParameterDirection.Input)
        {
            SqlParameter fp = new SqlParameter(param, SqlDbType.VarChar, maxlen);
            fp.IsNullable = true;
            fp.Direction = d;
            if (value == null)
                fp.Value = DBNull.Value;
            else
                fp.Value = value.Strip().Left(maxlen);
            return fp;
        }

        /// <summary>
        /// Creates a new char SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it</param>
        /// <returns></returns>
        public static SqlParameter CreateAsChar(string param, char? value, int len, ParameterDirection d = ParameterDirection.Input)
        {
            SqlParameter fp = new SqlParameter(param, SqlDbType.Char, len);
            fp.IsNullable = true;
            fp.Direction = d;
            if (value == null)
                fp.Value = DBNull.Value;
            else
                fp.Value = value;
            return fp;
        }
        /// <summary>
        /// Creates a new Xml SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it</param>
        /// <returns></returns>
        public static SqlParameter CreateAsXml(string param, string value, ParameterDirection d = ParameterDirection.Input)
        {
            SqlParameter fp = new SqlParameter(param, SqlDbType.Xml);
            fp.IsNullable = true;
            fp.Direction = d;
            if (value == null)
                fp.Value = DBNull.Value;
            else
                fp.Value = value;
            return fp;
        }
        /// <summary>
        /// Creates a new Small DateTime SqlParameter for adding to the Parameters collection.
        /// </summary>
        /// <param name="param">Parameter name</param>
        /// <param name="value">Value assigned to it</param>
        /// <returns></returns>
        public static SqlParameter CreateAsSmallDateTime(string param, DateTime? value, ParameterDirection d = ParameterDirection.Input)
        {
            try
            {
                // Same year-2000 floor as CreateAsDateTime; dates that pass are still bound by the
                // smalldatetime range on the server.
                if (value != null)
                    if (value.Value.Year < 2000)
                    {
                        Exception ae = new Exception("Date value is too early");
                        throw ae;
                    }
                SqlParameter fp = new SqlParameter(param, SqlDbType.SmallDateTime);
                fp.IsNullable = true;
                fp.Direction = d;
                if (value == null)
                    fp.Value = DBNull.Value;
                else
                    fp.Value = value;
                return fp;
            }
            catch (Exception ex)
            {
                System.Exception e = new System.Exception(string.Format("{0}={1}.", param, value.GetValueOrDefault()), ex);
                throw e;
            }
        }

        public static SqlParameter CreateAsIntTable(string param,  List<int> value, ParameterDirection d = ParameterDirection.Input)
        {
            try
            {
                SqlParameter fp = new SqlParameter(param, SqlDbType.Structured);
                fp.IsNullable = true;
                fp.Direction = d;
                // The name must match a user-defined table type on the server; a null list is sent
                // as DBNull instead of an empty table.
                fp.TypeName = IntTableType.TableTypeName;
                if (value == null)
                    fp.Value = DBNull.Value;
                else
                    fp.Value = new IntTableType(value).IDTable;
                return fp;
            }
            catch (Exception ex)
            {
                throw new Exception("Unable to create int table parameter", ex);
            }
        }

        /// <summary>
        ///  Get the value from the sql parameter as a string.
        /// </summary>
        /// <param name="p">the parameter</param>
        /// <returns>the string</returns>
        public static string ValueAsString(this SqlParameter p)
        {
            string v = null;
            // DBNull becomes null; any other value must already be a string or the cast throws.
            if (p.Value != DBNull.Value)
                v = (string)p.Value;
            return v;
        }
        /// <summary>
        /// Get the value from the sql parameter as an int.
        /// </summary>
        /// <param name="p">the parameter</param>
        /// <returns>the int</returns>
        public static int? ValueAsInt(this SqlParameter p)
        {
            int? v = null;
            if (p.Value != DBNull.Value)
                v = (int?)p.Value;
            return v;
        }
        /// <summary>
        /// Get the value from the sql parameter as a long.
        /// </summary>
        /// <param name="p">the parameter</param>
        /// <returns>the long</returns>
        public static long? ValueAsLong(this SqlParameter p)
        {
            long? v = null;
            if (p.Value != DBNull.Value)
                v = (long?)p.Value;
            return v;
        }
        /// <summary>
        /// Get the value from the sql parameter as a bool.
        /// </summary>
        /// <param name="p">the parameter</param>
        /// <returns>the bool</returns>
        public static bool ValueAsBool(this SqlParameter p)
        {
            bool v = false;
            // DBNull reads as false, so "no value" and false look the same to the caller.
            if (p.Value != DBNull.Value)
                v = (bool)p.Value;
            return v;
        }
    }

    /// <summary>
    /// This class is a general class for common functions used with X9 files
    /// </summary>
    public static class X9Common
    {
        public static string BestValue(string sIngested, string sAdjusted)
        {
            // The adjusted value wins whenever it is not null or empty; otherwise the ingested one
            // is kept, even if it is null as well.
            string sResult = sIngested;
            if (!string.IsNullOrEmpty(sAdjusted))
                sResult = sAdjusted;
            return sResult;
        }

        public static double? BestValue(double? dIngested, double? dAdjusted)
        {
            double? dResult = dIngested;
            // Any adjusted value that is not null is taken, zero or negative included; e.g.
            // ingested 12.5 with adjusted 0 returns 0.
            if ((dAdjusted != null) || (dAdjusted > 0))
                dResult = dAdjusted;
            return dResult;
        }

        public static decimal? BestValue(decimal? dIngested, decimal? dAdjusted)
        {
            decimal? dResult = dIngested;
            // Decimal form follows the same rule: any adjusted value that is not null is taken,
            // zero included.
            if ((dAdjusted != null) || (dAdjusted > 0))
                dResult = dAdjusted;
            return dResult;
        }
        public static string DisplayFileName(string sFilename)
        {
            try
            {
                string basename = Path.GetFileName(sFilename);
                string[] names = Path.GetFileName(basename).Split('.');
                // Names with six or more dot-separated parts are cut to the first six, so
                // "a.b.c.d.e.f.g" shows as "a.b.c.d.e.f"; shorter names are shown whole.
                if (names.Count() >= 6)
                    return string.Format("{0}.{1}.{2}.{3}.{4}.{5}", names[0], names[1], names[2], names[3], names[4], names[5]);
                else
                    return basename;
            }
            catch
            {
                // Any failure reading the path gives a fixed text instead of throwing, since the
                // result is only for display.
                return "Filename NA";
            }
        }

        /// <summary>
        /// Create the 9-Digit routing number.
        /// </summary>
        /// <param name="RoutingNum"></param>
        /// <param name="CheckDigit"></param>
        /// <returns></returns>
        public static string RoutingNum9(string RoutingNum, string CheckDigit)
        {
            string sResult = null;
            // A 9-character value is taken as it is, and the check digit is ignored.
            if ((RoutingNum != null) && (RoutingNum.Length == 9))
                sResult = RoutingNum;
            // Only an 8-character number with a 1-character check digit is joined, e.g. "12345678"
            // and "9" give "123456789"; any other shape returns null.
            if ((sResult == null) && (RoutingNum != null) && (CheckDigit != null) && (RoutingNum.Length == 8) && (CheckDigit.Length == 1))
                sResult = RoutingNum + CheckDigit;
            return sResult;
        }

        internal static EAdjustType GetAttributeAsAdjust(XElement e, EAdjustType defaultValue)
        {
            string v = e.AttributeAsString("adjust", null);
            EAdjustType r = EAdjustType.None;
            // The attribute value "GL" maps to EAdjustType.Batch; a missing attribute or any
            // unknown text gives the caller's default.
            switch (v)
            {
                case "Member": r = EAdjustType.Member; break;
                case "GL": r = EAdjustType.Batch; break;
                case "None": r = EAdjustType.None; break;
                case "Cancel": r = EAdjustType.Cancel; break;
                case "Reverse": r = EAdjustType.Reverse; break;
                default: r = defaultValue; break;
            }
            return r;
        }
    }

    /// <summary>
    /// Carries a ResultCode next to the message so callers can branch on the code instead of
    /// parsing text.
    /// </summary>
    public class X9Exception : Exception
    {
        public X9Exception(ResultCode r, string message)
            : base(message)
        {
            this.Result = r;
        }
        public X9Exception(ResultCode r)
            : this(r, r.ToString())
        {
        }
        public ResultCode Result;
    }

    /// <summary>
	/// Convert pdf pages to image file
	/// </summary>
	public class PdfConverter
    {
        #region DynamicPdf

        /// <summary>
        /// Extracts a page in the PDF file as image file.
        /// </summary>
        /// <param name="pageIndex">Index of the page.</param>
        /// <param name="pdfPath">The PDF path.</param>
        /// <param name="pageImagePath">The image path.</param>
        /// <param name="convertToFormatType">Type of the convert to format.</param>
        /// <returns></returns>
        public static bool ExtractPageImageDynamicPdf(int pageIndex, string pdfPath, string pageImagePath, System.Drawing.Imaging.ImageFormat convertToFormatType)
        {
            bool result = true;
            DBLogger dbl = new DBLogger();
            try
            {
                dbl.TechyInfo = string.Format("pageIndex:{0} pdfPath:{1} pageImagePath:{2}", pageIndex, pdfPath, pageImagePath);
                // Forced so the page, source and target paths are kept with any error that gets
                // logged.
                dbl.ForceTechyInfo = true;
                ceTe.DynamicPDF.Rasterizer.ImageFormat imageFormat = ToImageFormat(convertToFormatType);
                PdfRasterizer.AddLicense("YOUR-DYNAMICPDF-RASTERIZER-LICENSE-KEY");
                PdfRasterizer pdfRasterizer = new PdfRasterizer(pdfPath);
                // pageIndex is zero-based into Pages; a bad index, bad path or license failure is
                // caught below and the method returns false instead of throwing.
                pdfRasterizer.Pages[pageIndex].Draw(pageImagePath, imageFormat, ImageSize.Dpi300);
            }
            catch (Exception ex)
            {
                result = false;
                dbl.LogErrorMessage(ex, string.Format("Unable to save pdf image from file {0} page {1} to file {2} (using dynamic Pdf).", pdfPath, pageIndex, pageImagePath));
            }
            return result;
        }

        /// <summary>
        /// Get the number of pages in the PDF file.
        /// </summary>
        /// <param name="filePath">Path of the file.</param>
        /// <returns></returns>
        public static int GetPageCountFromPdfFile(string filePath)
        {
            // Returns 0 when the file cannot be opened, so callers cannot tell an unreadable file
            // from an empty one except by the logged error.
            int result = 0;
            DBLogger dbl = new DBLogger();
            try
            {
                ceTe.DynamicPDF.Document.AddLicense("YOUR-DYNAMICPDF-CORESUITE-LICENSE-KEY");
                ceTe.DynamicPDF.Merger.PdfDocument doc = new ceTe.DynamicPDF.Merger.PdfDocument(filePath);
                result = doc.Pages.Count;
            }
            catch (Exception ex)
            {
                dbl.LogErrorMessage(ex, string.Format("Cannot determine the number of pages in pdf file {0}.", filePath));
            }
            return result;
        }

        /// <summary>
        /// Gif, Jpeg and Tiff are mapped by equality; every other format, Bmp included, is drawn as
        /// Png. Tiff output uses CCITT Group 4.
        /// </summary>
        private static ceTe.DynamicPDF.Rasterizer.ImageFormat ToImageFormat(System.Drawing.Imaging.ImageFormat imageFormatType)
        {
            ceTe.DynamicPDF.Rasterizer.ImageFormat result = ceTe.DynamicPDF.Rasterizer.ImageFormat.Png;
            if (Equals(imageFormatType, System.Drawing.Imaging.ImageFormat.Gif))
                result = ceTe.DynamicPDF.Rasterizer.ImageFormat.Gif;
            else if (Equals(imageFormatType, System.Drawing.Imaging.ImageFormat.Jpeg))
                result = ceTe.DynamicPDF.Rasterizer.ImageFormat.Jpeg;
            else if (Equals(imageFormatType, System.Drawing.Imaging.ImageFormat.Tiff))
                result = ceTe.DynamicPDF.Rasterizer.ImageFormat.TiffWithCcitGroup4;
            return result;
        }
        #endregion
    }
}
