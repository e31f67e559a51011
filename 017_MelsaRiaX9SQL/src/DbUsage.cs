/*
 * Reads quarterly usage figures from the database and also exposes each count as an encrypted
 * string. GetUsageByQuarter runs the UsageByQuarter query text with an optional start date, builds
 * one UsageInfo per result row and returns the list. The list is empty when no rows match. Each
 * Encrypt* property of UsageInfo passes its count through Usage.Encrypt, using that object's
 * UsageDate and NumSpacesForWrap, so changing either value after loading changes the encrypted
 * text the properties return.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

using MelsaRia.Internal.Extensions;
using MelsaRia.Tools;

namespace MelsaRia.X9SQL
{
    public class UsageInfo
    {
        public String Quarter { get; set; }
        
        public Int32? ForwardDaySpan { get; set; }
        /// <summary>
        /// This is computed on every read: it is null when ForwardDaySpan is null, and otherwise it
        /// is the number's text after encryption. The Encrypt* properties below follow the same
        /// pattern.
        /// </summary>
        public String EncryptForwardDaySpan { get { return Encrypt(ForwardDaySpan); } }

        public Int32? ReturnDaySpan { get; set; }
        public String EncryptReturnDaySpan { get { return Encrypt(ReturnDaySpan); } }

        public Int32? ItemsProcessed { get; set; }
        public String EncryptItemsProcessed { get { return Encrypt(ItemsProcessed); } }

        public Int32? IncomingForwardItems { get; set; }
        public String EncryptIncomingForwardItems { get { return Encrypt(IncomingForwardItems); } }

        public Int32? OutgoingForwardItems { get; set; }
        public String EncryptOutgoingForwardItems { get { return Encrypt(OutgoingForwardItems); } }

        public Int32? ReturnItemsProcessed { get; set; }
        public String EncryptReturnItemsProcessed { get { return Encrypt(ReturnItemsProcessed); } }

        public Int32? IncomingReturnItems { get; set; }
        public String EncryptIncomingReturnItems { get { return Encrypt(IncomingReturnItems); } }

        public Int32? OutgoingReturnItems { get; set; }
        public String EncryptOutgoingReturnItems { get { return Encrypt(OutgoingReturnItems); } }

        public Int32? ForwardVendors { get; set; }
        public String EncryptForwardVendors { get { return Encrypt(ForwardVendors); } }

        public Int32? ReturnVendors { get; set; }
        public String EncryptReturnVendors { get { return Encrypt(ReturnVendors); } }

        /// <summary>
        /// UsageDate and NumSpacesForWrap are copied into each Usage instance that Encrypt creates,
        /// so they control the result of every Encrypt* property.
        /// </summary>
        public DateTime UsageDate { get; set; }
        public int NumSpacesForWrap { get; set; }

        /// <summary>
        /// Encrypt the value using the usage date and wrap settings
        /// </summary>
        private string Encrypt(Int32? value)
        {
            // A null count gives a null encrypted string rather than encrypting empty text.
            if (!value.HasValue)
                return null;

            // A new Usage object is built for each call, so each encrypted property reflects the
            // UsageDate and NumSpacesForWrap values at the moment it is read.
            return new Usage() { NumSpacesForWrap = this.NumSpacesForWrap, UsageDate = this.UsageDate }.Encrypt(value.ToString());
        }

        public UsageInfo()
        {
            // The defaults are the current local date and time and a NumSpacesForWrap of 10.
            // Callers can overwrite both before reading any encrypted property.
            UsageDate = DateTime.Now;
            NumSpacesForWrap = 10;
        }
    }

    class DbUsage
    {
        /// <summary>
        /// Return usage by quarter
        /// </summary>
        /// <param name="o"></param>
        /// <param name="startDate"></param>
        /// <returns>UsageInfo objects</returns>
        public static List<UsageInfo> GetUsageByQuarter(SqlOptions o, DateTime? startDate)
        {
            // The list is created before the try, so the caller always gets a list. If reading
            // fails partway and the exception is handled, the list holds only the rows read up to
            // that point.
            List<UsageInfo> list = new List<UsageInfo>();

            try
            {
				// The SQL text comes from the resource file and uses @StartDate, which the parameter below declares.
				string sql = Database.DbQueries.UsageByQuarter;

                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand(sql, conn))
                {
                    // A null start date is turned into DBNull here so the parameter is still sent.
                    cmd.Parameters.AddWithValue("@StartDate", startDate.HasValue ? (object)startDate.Value : DBNull.Value);

                    // The connection is opened only after the parameter is in place. The nested
                    // using statements dispose the reader before the connection.
                    conn.Open();
					using (SqlDataReader rdr = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                    {
                        while (rdr.Read())
                        {
                            UsageInfo info = new UsageInfo();
                            info.Quarter = rdr.GetString("Quarter");

                            // Each count is read with 0 supplied as GetInt's fallback, unlike
                            // Quarter, which is read without one.
                            info.ForwardDaySpan = rdr.GetInt("ForwardDaySpan", 0);
                            info.ReturnDaySpan = rdr.GetInt("ReturnDaySpan", 0);
                            info.ItemsProcessed = rdr.GetInt("ItemsProcessed", 0);

                            info.IncomingForwardItems = rdr.GetInt("IncomingForwardItems", 0);
                            info.OutgoingForwardItems = rdr.GetInt("OutgoingForwardItems", 0);
                            info.ReturnItemsProcessed = rdr.GetInt("ReturnItemsProcessed", 0);

                            info.IncomingReturnItems = rdr.GetInt("IncomingReturnItems", 0);
                            info.OutgoingReturnItems = rdr.GetInt("OutgoingReturnItems", 0);

                            info.ForwardVendors = rdr.GetInt("ForwardVendors", 0);
                            info.ReturnVendors = rdr.GetInt("ReturnVendors", 0);

                            // Each row becomes a separate UserInfo-style record in the list, in
                            // the order the query returns the rows.
                            list.Add(info);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return list;
        }
    }
}
