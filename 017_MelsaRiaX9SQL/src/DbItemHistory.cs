using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL
{
    internal class DbItemHistory
    {
        /// <summary>The _ItemHistory table caches non-static (i.e. changing) values and organizes them in a way for quick retrieval.
        /// The contents are erased (cleared) and re-calculated by the _ItemHistory_UPDATE program. We did this to avoid going against the
        /// _Item table which is huge for records. This function lets us do that.
        /// Historical information is additionally organized by the RoutingRT + ReturnRef.</summary>
        public static bool Update(SqlOptions o, 
            long? nReturnID, 
            string endorsingRoutingNum, //item endorsing RT - not destination RT.
            bool forceRedo)
        {
            // Stays false unless the stored procedure call returns without throwing;
            // HandleException's outcome is never reflected here.
            bool bSuccess = false;

            try
            {
                // This mutates the caller's options object, so the longer timeout also applies to
                // any later call that reuses the same SqlOptions.
                o.CommandTimeout = 400;

                using (var con = new SqlConnection(o.ConnectionString))
                using (var cmd = new SqlCommand("_ItemHistory_UPDATE", con))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    con.Open();

                    // Sized to 9 characters; this is the endorsing routing number of the item, not
                    // the destination routing number.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@BankRT", endorsingRoutingNum, 9, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", nReturnID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@Redo", forceRedo, ParameterDirection.Input));

                    // A null nReturnID is passed through as a parameter value; no check guards it
                    // here as the reader overload does.
                    SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o);
                    bSuccess = true;
                }
            }
            catch (Exception exc)
            {
                DbCommon.HandleException(exc, o);
            }

            return bSuccess;
        }

        ///<summary>Return either cached data created by the _ItemHistory_UPDATE (fastest method), or return data real time:<para/>
        ///a) return historical information<para/>
        ///b) organized by (destination??) bank Routing# + returnReference
        ///Step by step algorithm is in _ItemHistory_UPDATE
        ///</summary>
        public static List<ItemHistoryInfo> Get(SqlOptions o, long? nReturnID, string endorsingRoutingNum, bool includeEarlyWarning, bool forceRedo)
        {
            // Stays null only when forceRedo is true, which sends the flow straight to the rebuild
            // below.
            List<ItemHistoryInfo> list = null;

            // ----------------- First we check if the information is already cached.
            if (forceRedo == false)
            {
                // An empty list counts as not cached, so an item with genuinely no history
                // rebuilds the cache on every call.
                list = Get(o, nReturnID, includeEarlyWarning);
            }

            // ----------------- NOT CACHED?  update the _ItemHistory table. This is how caching works.
            if (list == null || list.Count == 0)
            {
                // ItemHistory is called either from X9editor, which by then has its own sql settings,
                // or from X9 batcher, which does not have original winform settings (nor does it need it).
                DbItemHistory.Update(DbCommon.GetOptions(), nReturnID, endorsingRoutingNum, forceRedo);
                // after _Update, _Select will find the records in their new form.
                list = Get(o, nReturnID, includeEarlyWarning);
            }
            // Any failure in the update or in the second read still returns a list, empty rather
            // than null, because the reader overload swallows exceptions.
            return list;
        }

        /// <summary>Return historical information organized by bank Routing# + returnReference.
        /// (see fetch algorithm in _ItemHistory_UPDATE)</summary>
        public static List<ItemHistoryInfo> Get(SqlOptions o, long? nReturnID, bool include68)
        {
            // Created before the try so callers get an empty list, never null, when the read
            // fails.
            var list = new List<ItemHistoryInfo>();
            try
            {
                // Thrown inside the try, so a missing id is routed to HandleException and yields
                // an empty list instead of propagating.
                if (nReturnID.HasValue == false)
                    throw new Exception("nReturnID is not set");

                var currentUserName = DbUser.CurrentUserName;
                using (var con = new SqlConnection(o.ConnectionString))
                {
                    using (var cmd = new SqlCommand("_ItemHistory_SELECT", con))
                    {
                        cmd.CommandType = CommandType.StoredProcedure;

                        // Fetching by nReturnID
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBigInt("@ReturnItemID", nReturnID, ParameterDirection.Input));
                        cmd.Parameters.Add(SqlParameterEx.CreateAsBit("@Include68", include68, ParameterDirection.Input));

                        con.Open();
                        using (var dr = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                        {
                            while (dr.Read())
                            {
                                var ih = new ItemHistoryInfo();
                                // ReturnItemID is assigned again a few lines below from the same
                                // column; the second assignment wins.
                                ih.ReturnItemID = dr.GetLongOrNull("ReturnItemID");
                                ih.MatchItemID = dr.GetLongOrNull("MatchItemID");
                                ih.MatchReturnItemID = dr.GetLongOrNull("MatchReturnItemID");
                                ih.ReturnItemID = dr.GetLongOrNull("ReturnItemID");
                                ih.SequenceNum = dr.GetString("SequenceNum");
                                ih.RecordedDateTime = dr.GetDateTime("RecordedDateTime");
                                // A database null amount reads as 0 rather than null.
                                ih.ItemAmount = dr.GetDecimal("ItemAmount", 0);
                                ih.ItemChannelID = dr.GetIntOrNull("ItemChannelID");
                                ih.BOFDDepAccountNum = dr.GetString("BOFDDepAccountNum");
                                ih.BOFDBusinessDate = dr.GetDateTime("BOFDBusinessDate");
                                ih.BOFDAddendCount = dr.GetIntOrNull("BOFDAddendCount");
                                ih.ReturnRef = dr.GetLongOrNull("ReturnRef");

                                // The biller trace columns are read from the same row only when
                                // requested; the stored procedure gets the same flag, so both must
                                // agree or the reader will ask for columns that are not there.
                                if (include68)
                                {
                                    ih.BillerTrace = new BillerTraceInfo();
                                    // Passed by ref to the backing field because a property cannot
                                    // be passed by ref.
                                    DbBillerTrace.Read(dr, ref ih._BillerTrace);
                                } //include68

                                // Rows are kept in the order the stored procedure returns them.
                                list.Add(ih);
                            } //while (reader.Read())
                        } //using (var dr = SqlCommandEx.ExecuteReaderWithRetry)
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
