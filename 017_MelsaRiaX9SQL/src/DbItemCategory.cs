/*
 * Manages item category rows: it deletes or hides categories in bulk through stored procedures,
 * inserts a single category, and reads the active categories into ItemCategory objects.
 * DeleteCategories and HideAllCategories delegate to DbCommon.ExecuteStoredProc. AddItemCategory
 * and GetItemCategories open their own connection from o.ConnectionString and send exceptions to
 * DbCommon.HandleException.
 */
namespace MelsaRia.X9SQL
{
    using MelsaRia.Internal.Extensions;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;

    /// <summary>
    /// Plain holder for one category. GetItemCategories fills it from the ItemCategoryID, FullName
    /// and ShortName columns, and AddItemCategory sends the same three values.
    /// </summary>
    public class ItemCategory
    {
        public int ItemCategoryID { get; set; }
        public string FullName { get; set; }
        public string ShortName { get; set; }
    }

    static internal class DbItemCategory
    {

        /// <returns>Returns > 0 if successful</returns>
        static public int DeleteCategories(SqlOptions o)
        {
            // A null result from ExecuteStoredProc becomes 0, so a caller testing for a value
            // above 0 treats it as failure.
            int? ret = DbCommon.ExecuteStoredProc(o, "_ItemCategory_DELETE");
            return ret.HasValue ? ret.Value : 0;
        }


        /// <returns>Returns > 0 if successful</returns>
        static public int HideAllCategories(SqlOptions o)
        {
            int? ret = DbCommon.ExecuteStoredProc(o, "_ItemCategory_HIDEALL");
            return ret.HasValue ? ret.Value : 0;
        }


        /// <returns>Returns > 0 if successful</returns>
        static public int AddItemCategory(SqlOptions o, ItemCategory p)
        {
            // Holds the count from ExecuteNonQueryWithRetry and stays 0 if an exception is handled
            // before execution finishes.
            int ret = 0;
            try
            {
                using (SqlConnection Connection = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_ItemCategory_INSERT", Connection))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    Connection.Open();

                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@ItemCategoryID", p.ItemCategoryID, ParameterDirection.Input));
                    // FullName and ShortName are sent with varchar sizes 50 and 10 respectively.
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@FullName", p.FullName, 50, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@ShortName", p.ShortName, 10, ParameterDirection.Input));
                    ret = SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o);
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            return ret;
        }


        /// <returns>Returns the active item categories in list order</returns>
        static public List<ItemCategory> GetItemCategories(SqlOptions o)
        {
            List<ItemCategory> l = new List<ItemCategory>();

            try
            {
                // Only rows with Active=1 are returned, ordered by ListOrder ascending. SELECT *
                // brings every column, but only ItemCategoryID, FullName and ShortName are read.
                var sql = "SELECT * FROM _ItemCategory WHERE Active=1 ORDER BY ListOrder ASC";

                using (SqlConnection con = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand(sql, con))
                {
                    con.Open();

                    using (SqlDataReader dr = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                    {
                        while (dr.Read())
                        {
                            ItemCategory p = new ItemCategory();
                            p.ItemCategoryID = dr.GetInt("ItemCategoryID");
                            p.FullName = dr.GetString("FullName");
                            p.ShortName = dr.GetString("ShortName");
                            l.Add(p);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }
            // On a handled exception the list holds whatever rows were read before the failure; it
            // is never null.
            return l;
        }
    }
}
