/*
 * Loads, inserts and deletes return-code rows through stored procedures. The two load methods each
 * open their own connection from o.ConnectionString, run _ReturnCode_SELECTALL through the retry
 * extension and turn each row into a ReturnCode. They differ in which dictionaries they fill and
 * how they report failure. Add and DeleteAll instead open and close the shared o.Connection, and
 * each reports failure by returning false after passing the exception to DbCommon.HandleException.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using MelsaRia.Internal.Extensions;

namespace MelsaRia.X9SQL.Database
{
    internal class DbReturnCode
    {

        /// <summary>
        /// Fills two lookups from the same rows: codes keyed by X9ReturnClient.GetKey over Code and
        /// CatalystCode, and frbonly keyed by Code alone. Both dictionaries are created before the
        /// query, so on failure the out values are not null. They may still hold only the rows read
        /// before the error, and the method returns false.
        /// </summary>
        public static bool LoadFromDb( SqlOptions o, out Dictionary<string, ReturnCode> codes, out Dictionary<char, ReturnCode> frbonly)
        {
            bool b = true;
            codes = new Dictionary<string, ReturnCode>();
            frbonly = new Dictionary<char, ReturnCode>();
            
            try
            {
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cm = new SqlCommand("_ReturnCode_SELECTALL", cn))
                    {
                        cm.CommandType = CommandType.StoredProcedure;
                        cn.Open();

                        using (SqlDataReader dr = cm.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                ReturnCode retCode = new ReturnCode();
                                retCode.Code = (char)dr.GetChar("Code");
                                retCode.Description = dr.GetString("Description");
                                retCode.ShortDescription = dr.GetString("ShortDescription");
                                retCode.CatalystCode = dr.GetString("CatalystCode");
                                
                                //load the codes dictionary
                                string key = X9ReturnClient.GetKey(retCode.Code, retCode.CatalystCode);
                                // When two rows map to one key, the first row read is kept and
                                // later ones are dropped, so the result depends on the order in
                                // which the procedure returns rows.
                                if (!codes.ContainsKey(key))
                                {
                                    codes.Add(key, retCode);
                                }

                               
                                // Several rows can share a Code with different CatalystCode
                                // values; only the first row for each Code lands here, while codes
                                // can hold all of them.
                                if (!frbonly.ContainsKey(retCode.Code))
                                {
                                    frbonly.Add(retCode.Code, retCode);
                                }

                            }

                        }

                    }

                }
            }
            catch (Exception ex)
            {
                b = false;
                DbCommon.HandleException(ex, o,"Unable to load return codes from the database");
            }
            

            return b;
        }



        /// <summary>
        /// Runs the same query as LoadFromDb, but builds keys inline as Code followed by
        /// CatalystCode; for example, 'R' and "A01" give "RA01". There is no success flag: on
        /// failure the exception goes to HandleException, and the dictionary built so far, possibly
        /// empty, is returned.
        /// </summary>
        public static Dictionary<string, ReturnCode> LoadNonUniqueFromDb(SqlOptions o)
        {

            Dictionary<string, ReturnCode> codes = new Dictionary<string, ReturnCode>();

            try
            {
                //force it to reload
                codes = new Dictionary<string, ReturnCode>();
              
                using (SqlConnection cn = new SqlConnection(o.ConnectionString))
                {
                    using (SqlCommand cm = new SqlCommand("_ReturnCode_SELECTALL", cn))
                    {
                        cm.CommandType = CommandType.StoredProcedure;
                        cn.Open();

                        using (SqlDataReader dr = cm.ExecuteReaderWithRetry(o))
                        {
                            while (dr.Read())
                            {
                                ReturnCode retCode = new ReturnCode();
                                retCode.Code = (char)dr.GetChar("Code");
                                retCode.Description = dr.GetString("Description");
                                retCode.ShortDescription = dr.GetString("ShortDescription");
                                retCode.CatalystCode = dr.GetString("CatalystCode");

                                //load the codes dictionary
                                string key = string.Format("{0}{1}", retCode.Code, retCode.CatalystCode);

                                // Duplicate keys keep the first row read, as in LoadFromDb.
                                if (!codes.ContainsKey(key))
                                {
                                    codes.Add(key, retCode);
                                }
                            }

                        }

                    }

                }

            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o, "Unable to load catalyst return codes from the database");
            }

            return codes;

        }

  

        /// <summary>
        /// Inserts one return code with _ReturnCode_INSERT, sending Description, ShortDescription
        /// and CatalystCode with sizes 256, 15 and 3. Returns false if anything throws. The finally
        /// block closes o.Connection whether or not the insert worked, so the connection is not
        /// left open between calls.
        /// </summary>
        public static bool Add(SqlOptions o, ReturnCode r)
        {
            bool b = true;

            try
            {
                // Runs on the connection in o, so it takes part in a transaction begun there.
                o.Connection.Open();
                using (SqlCommand cm = SqlCommandEx.GetSqlCommand("_ReturnCode_INSERT", o.Connection))
                {
                    cm.CommandType = CommandType.StoredProcedure;
                    
                    cm.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Code", r.Code));
                    cm.Parameters.Add(SqlParameterEx.CreateAsVarChar("@Description", r.Description,256));
                    cm.Parameters.Add(SqlParameterEx.CreateAsVarChar("@ShortDescription", r.ShortDescription, 15));
                    cm.Parameters.Add(SqlParameterEx.CreateAsVarChar("@CatalystCode", r.CatalystCode,3));

                    cm.ExecuteInsertWithRetry(o);
                    

                }

            }
            catch (Exception ex)
            {
                b = false;
                DbCommon.HandleException(ex, o);
            }
            finally
            {
                o.Connection.Close();
            }

            return b;
        }


        /// <summary>
        /// Removes the rows through _ReturnCode_DELETEALL on o.Connection; failure handling and
        /// closing of the connection match Add.
        /// </summary>
        public static bool DeleteAll(SqlOptions o)
        {
            bool b = true;

            try
            {
                // Runs on the connection in o, so it takes part in a transaction begun there.
                o.Connection.Open();
                using (SqlCommand cm = SqlCommandEx.GetSqlCommand("_ReturnCode_DELETEALL", o.Connection))
                {
                    cm.CommandType = CommandType.StoredProcedure;
                   
                    cm.ExecuteNonQueryWithRetry(o);


                }

            }
            catch (Exception ex)
            {
                b = false;
                DbCommon.HandleException(ex, o);
            }
            finally
            {
                o.Connection.Close();
            }

            return b;
        }




    }
}
