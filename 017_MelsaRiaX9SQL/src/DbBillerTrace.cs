/*
 * Holds the biller trace data of an item and loads it with a single stored procedure call.
 * DbBillerTrace.Get sends the item's identifier parameters to _X937_68_BillerTrace_SELECT and
 * fills a BillerTraceInfo from the first row through Read. It returns null when there is no row or
 * an exception was handled. BillerTraceInfo joins the stored early warning codes and the member
 * tier and score into one display string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    public class BillerTraceInfo
    {
        /// <summary>
        /// The getter builds a new ItemIdentifier from the three ID properties on every read, so
        /// changing the returned object does not change this instance. The setter copies the three
        /// IDs and dereferences value, so assigning null throws.
        /// </summary>
        public ItemIdentifier ItemIdentifier
        {
            get { return new ItemIdentifier {ForwardItemID = ItemID, ReturnItemID = ReturnItemID, CreditItemID = CreditItemID }; }
            set
            {
                ItemID = value.ForwardItemID;
                ReturnItemID = value.ReturnItemID;
                CreditItemID = value.CreditItemID;
            }
        }
        public long? ItemID { get; set; }
        public long? ReturnItemID { get; set; }
        public long? CreditItemID { get; set; }

        public long? BillerTraceID{ get; set; }
        public long? FileID { get; set; }
        public long? CLID { get; set; }
        public long? BundleID { get; set; }
        public string OwnerIdentifier { get; set; }
        public string UserData { get; set; }
        public string EarlyWarningCode1 { get; set; }
        public string EarlyWarningCode2 { get; set; }
        public string EarlyWarningCode3 { get; set; }
        public string MemberTier { get; set; }
        public string MemberScore { get; set; }
        /// <summary>
        /// Each non-empty part is written with a trailing space, and tier and score get labels; for
        /// example, code R01, tier 3 and no score give "R01 Tier:3 ". Raw UserData is used only
        /// when all five parts are empty.
        /// </summary>
        public string UserDataFormatted
        {
            get
            {
                var sb = new System.Text.StringBuilder();

                if (!string.IsNullOrEmpty(EarlyWarningCode1))
                    sb.AppendFormat("{0} ", EarlyWarningCode1);

                if (!string.IsNullOrEmpty(EarlyWarningCode2))
                    sb.AppendFormat("{0} ", EarlyWarningCode2);

                if (!string.IsNullOrEmpty(EarlyWarningCode3))
                    sb.AppendFormat("{0} ", EarlyWarningCode3);

                if (!string.IsNullOrEmpty(MemberTier))
                    sb.AppendFormat("Tier:{0} ", MemberTier);

                if (!string.IsNullOrEmpty(MemberScore))
                    sb.AppendFormat("Score:{0} ", MemberScore);

                if (sb.Length == 0)
                    sb.Append(UserData);

                return sb.ToString();
            }
        }
    }

    public class DbBillerTrace
    {
        /// <summary>
        /// Copies the current row's columns into b; CreditItemID is not read, so it keeps whatever
        /// value b already had.
        /// </summary>
        internal static void Read(SqlDataReader rdr, ref BillerTraceInfo b)
        {
            b.BillerTraceID = rdr.GetLongOrNull("BillerTraceID");
            b.ItemID = rdr.GetLongOrNull("ItemID");
            b.ReturnItemID = rdr.GetLongOrNull("ReturnItemID");
            b.FileID = rdr.GetLongOrNull("FileID");
            b.BundleID = rdr.GetLongOrNull("BundleID");
            b.CLID = rdr.GetLongOrNull("CLID");
            b.UserData = rdr.GetString("UserData");
            b.OwnerIdentifier = rdr.GetString("OwnerIdentifier");
            b.EarlyWarningCode1 = rdr.GetString("EarlyWarningCode1");
            b.EarlyWarningCode2 = rdr.GetString("EarlyWarningCode2");
            b.EarlyWarningCode3 = rdr.GetString("EarlyWarningCode3");
            b.MemberTier = rdr.GetString("MemberTier");
            b.MemberScore = rdr.GetString("MemberScore");
            
        }
        /// <summary>
        /// Only the first row is used; the break leaves any further rows unread.
        /// </summary>
        static public BillerTraceInfo Get(SqlOptions o, ItemIdentifier iid)
        {
            BillerTraceInfo b = null;

            try
            {
                using (SqlConnection connection = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_X937_68_BillerTrace_SELECT", connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.Parameters.AddRange(SqlParameterEx.GetItemParameters(iid));

                    connection.Open();

                    using (SqlDataReader rdr = cmd.ExecuteReaderWithRetry(o))
                    {
                        while (rdr.Read())
                        {
                            b = new BillerTraceInfo();
                            DbBillerTrace.Read(rdr, ref b);
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return b;
        }
    }
}
