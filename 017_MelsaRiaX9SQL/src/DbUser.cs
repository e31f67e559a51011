/*
 * Looks up and maintains user records. Every GetUserID overload funnels into the three-argument
 * version. That version returns a positive override id directly; otherwise it resolves a name
 * through the _GetUserID procedure, using the override name if given or else CurrentUserName,
 * which prefers the web request's identity. GetUsers and GetUser read the _User table with inline
 * SQL, GetUserByName calls _GetUserByName and reads every field back from output parameters, and
 * Update writes a UserInfo through _User_UPDATE. UserItemOptions travel as XML through Serializer
 * in both directions, and each database call passes its exceptions to DbCommon.HandleException.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

using MelsaRia.Internal.Extensions;
using MelsaRia.X9SQL.Settings;
using MelsaRia.X9SQL.Utils;
using MelsaRia.Scanner.PaniniScanner;

using System.IO;
using System.Web;

namespace MelsaRia.X9SQL
{
    public class UserInfo
    {
        public int UserID { get; set; }
        public string UserName { get; set; }
        public UserItemOptions ItemOptions { get; set; }

        public DateTime? LastAccess { get; set; }
        public string ScannerAddress { get; set; }
        public ScannerType? ScannerType { get; set; }
        /// <summary>
        /// Reading this property requires ScannerType to be set, because .Value on a null
        /// ScannerType throws InvalidOperationException.
        /// </summary>
        public int ScannerTypeValue { get { return (int)this.ScannerType.Value; } }
    }

    static class DbUser
    {
        /// <summary>
        /// The overloads below only fill in defaults: the string and ConnectionInfo forms build
        /// SqlOptions through DbCommon.GetOptions, and any override that is not taken is passed on
        /// as null.
        /// </summary>
        static public Int32? GetUserID(ConnectionInfo conn)
        {
            return GetUserID(DbCommon.GetOptions(conn), null, null);
        }

        static public Int32? GetUserID(String _Connection, Int32? overrideUser)
        {
            return GetUserID(DbCommon.GetOptions(_Connection), overrideUser, null);
        }

        static public Int32? GetUserID(ConnectionInfo conn, Int32? overrideUser)
        {
            return GetUserID(DbCommon.GetOptions(conn), overrideUser, null);
        }

        static public Int32? GetUserID(ConnectionInfo conn, String overrideUserName)
        {
            return GetUserID(DbCommon.GetOptions(conn), null, overrideUserName);
        }

        static public Int32? GetUserID(SqlOptions o)
        {
            return GetUserID(o, null, null);
        }

        static public Int32? GetUserID(SqlOptions o, Int32? overrideUser)
        {
            return GetUserID(o, overrideUser, null);
        }

        static public string CurrentUserName
        {
            get
            {
                // The process user name is the starting value, and it is kept if reading the web
                // context throws, since the catch block below ignores that exception.
                string name = System.Environment.UserName;

                try
                {
                    // Inside a web request with a user, the authenticated identity's name is used;
                    // otherwise the environment user name is used.
                    if (HttpContext.Current != null && HttpContext.Current.User != null)
                    {
                        name = HttpContext.Current.User.Identity.Name;
                    }
                    else
                    {
                        name = System.Environment.UserName;
                    }
                }
                catch 
                {
                }

                // Strips any domain prefix, so for example "DOMAIN\\jsmith" becomes "jsmith"; dots are kept.
                return Path.GetFileName(name);
            }
        }

        static public Int32? GetUserID(SqlOptions o, Int32? overrideUser, String overrideUserName)
        {
            Int32? nID = null;

            try
            {
                // An override id counts only when it is positive. For example, overrideUser 7
                // returns 7 without touching the database, while overrideUser 0 or a negative
                // value falls through to the name lookup.
                if ((overrideUser != null) && (overrideUser > 0))
                    return overrideUser;

                string userName = CurrentUserName;

                // A non-empty override name replaces the current user's name; a null or empty one
                // leaves CurrentUserName in use.
                if (!string.IsNullOrEmpty(overrideUserName))
                    userName = overrideUserName;

                o.LogOn = false; // don't log when calling _GetUserID

                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_GetUserID", conn))
                {
                    cmd.CommandType = CommandType.StoredProcedure;

                    conn.Open();
                    // The name is sent as VarChar(50), so a longer input value is cut to the
                    // declared size when it is sent.
                    SqlParameter pUserName = new SqlParameter("@UserName", SqlDbType.VarChar, 50);
                    pUserName.Value = userName;

                    cmd.Parameters.Add(pUserName);
                    // These helpers add the output parameters that the procedure fills. The id is
                    // read back from @nID after execution.
                    cmd.Parameters.Add(SqlParameterEx.IDParamAsInt());
                    cmd.Parameters.Add(SqlParameterEx.ErrParam());

                    // The scalar result is discarded; only the output parameters are read once
                    // execution completes.
                    SqlCommandEx.ExecuteScalarWithRetry(cmd, o);
                    // A DBNull output means no user matched and yields null.
                    nID = SqlCommandEx.OutputAsInt(cmd, "@nID");
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return nID;
        }

        public static UserInfo GetCurrentUser(ConnectionInfo conn)
        {
            // The lookup uses CurrentUserName, which already has any domain prefix removed before
            // GetUserByName receives it.
            return DbUser.GetUserByName(DbCommon.GetOptions(conn), CurrentUserName);
        }

        static public List<UserInfo> GetUsers(SqlOptions o)
        {
            List<UserInfo> infoList = new List<UserInfo>();

            try
            {
                // All users are returned, ordered by name, with no filter.
                string selectText =
                    "SELECT UserID, UserName, ItemOptions, ScannerAddress, ScannerType " +
                    "FROM _User " +
                    "ORDER BY UserName";

                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand(selectText, conn))
                {
                    conn.Open();

                    using (SqlDataReader rdr = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                    {
                        while (rdr.Read())
                        {
                            UserInfo info = new UserInfo();
                            info.UserID = rdr.GetInt("UserID");
                            info.UserName = rdr.GetString("UserName");
                            info.ScannerAddress = rdr.GetString("ScannerAddress");
                            // The 0 fallback from GetInt is cast to ScannerType, so ScannerType is
                            // never null on users read here and ScannerTypeValue can be read for
                            // them.
                            info.ScannerType = (ScannerType)rdr.GetInt("ScannerType", 0);

                            string itemOptionsAsXml = rdr.GetString("ItemOptions");
                            // ItemOptions is stored as XML text in the row and is turned back into
                            // a UserItemOptions object for each user.
                            info.ItemOptions = Serializer.FromXml<UserItemOptions>(itemOptionsAsXml, true);

                            infoList.Add(info);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return infoList;
        }

        static public UserInfo GetUser(SqlOptions o, int userID)
        {
            // The object is created, and its UserID set, before the query runs. An id with no
            // matching row therefore yields an object with only UserID filled, rather than null.
            UserInfo info = new UserInfo();

            try
            {
                info.UserID = userID;

                string selectText =
                    "SELECT UserID, UserName, ItemOptions, ScannerAddress, ScannerType " +
                    "FROM _User " +
                    "WHERE UserID=@UserID";

                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand(selectText, conn))
                {
                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", userID, ParameterDirection.InputOutput));

                    conn.Open();

                    using (SqlDataReader rdr = SqlCommandEx.ExecuteReaderWithRetry(cmd, o))
                    {
                        // When no row matches, the loop body never runs and the fields other than
                        // UserID stay unset.
                        while (rdr.Read())
                        {
                            info.UserID = rdr.GetInt("UserID");
                            info.UserName = rdr.GetString("UserName");
                            info.ScannerAddress = rdr.GetString("ScannerAddress");
                            info.ScannerType = (ScannerType)rdr.GetInt("ScannerType", 0);

                            string itemOptionsAsXml = rdr.GetString("ItemOptions");
                            info.ItemOptions = Serializer.FromXml<UserItemOptions>(itemOptionsAsXml, true);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return info;
        }

        static public UserInfo GetUserByName(SqlOptions o, string userName)
        {
            UserInfo info = new UserInfo();
            // Any domain prefix is stripped before the name is sent, in the same way
            // CurrentUserName does.
            info.UserName = Path.GetFileName(userName);

            try
            {
                // This serializes ItemOptions, which is still unset on this new object, as the
                // input value of the @ItemOptions input-output parameter.
                string optionsAsXml = Serializer.ToXml<UserItemOptions>(info.ItemOptions);
                string scannerAddress = null;
                int? scannerType = null;

                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_GetUserByName", conn))
                {
                    cmd.CommandType = CommandType.StoredProcedure;

                    conn.Open();
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@UserName", info.UserName, 50, ParameterDirection.Input));

                    cmd.Parameters.Add(SqlParameterEx.CreateAsXml("@ItemOptions", optionsAsXml, ParameterDirection.InputOutput));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@ScannerAddress", scannerAddress, 250, ParameterDirection.InputOutput));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@ScannerType", scannerType, ParameterDirection.InputOutput));

                    cmd.Parameters.Add(SqlParameterEx.IDParamAsInt());
                    cmd.Parameters.Add(SqlParameterEx.ErrParam());

                    // Every field comes back through the input-output and output parameters; the
                    // scalar result is not used.
                    SqlCommandEx.ExecuteScalarWithRetry(cmd, o);

                    int? userID = SqlCommandEx.OutputAsInt(cmd, "@nID");
                    // UserID stays 0 when the procedure returns no id.
                    if (userID.HasValue)
                        info.UserID = userID.Value;

                    info.UserName = SqlCommandEx.OutputAsString(cmd, "@UserName");

                    optionsAsXml = SqlCommandEx.OutputAsString(cmd, "@ItemOptions");
                    info.ItemOptions = Serializer.FromXml<UserItemOptions>(optionsAsXml, true);

                    info.ScannerAddress = SqlCommandEx.OutputAsString(cmd, "@ScannerAddress");
                    // A null scanner type output becomes 0 before the cast, so ScannerType is set
                    // on the object returned here as well.
                    info.ScannerType = (ScannerType)SqlCommandEx.OutputAsIntNotNull(cmd, "@ScannerType", 0);
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return info;
        }

        static public bool Update(SqlOptions o, UserInfo info)
        {
            bool success = true;

            try
            {
                // A UserInfo with an id of 0 or below is rejected before any connection is opened.
                // The exception raised here goes to the same catch block as database errors.
                if (info.UserID <= 0)
                    throw new Exception("User id is not set");

                // ItemOptions is serialized to XML before the connection opens, so a serialization
                // failure happens before any database work.
                string optionsAsXml = Serializer.ToXml<UserItemOptions>(info.ItemOptions);

                using (SqlConnection conn = new SqlConnection(o.ConnectionString))
                using (SqlCommand cmd = new SqlCommand("_User_UPDATE", conn))
                {
                    cmd.CommandType = CommandType.StoredProcedure;

                    conn.Open();

                    cmd.Parameters.Add(SqlParameterEx.CreateAsInt("@UserID", info.UserID, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@UserName", info.UserName, 50, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsXml("@ItemOptions", optionsAsXml, ParameterDirection.Input));
                    cmd.Parameters.Add(SqlParameterEx.CreateAsVarChar("@ScannerAddress", info.ScannerAddress, 250, ParameterDirection.Input));

                    // @ScannerType is sent only when it is set; when it is null, the parameter is
                    // left out of the call entirely.
                    if (info.ScannerType.HasValue)
                        cmd.Parameters.Add(SqlParameterEx.CreateAsTinyInt("@ScannerType", (int)info.ScannerType.Value, ParameterDirection.Input));

                    // Success means the rows-affected count is exactly 1; a count of zero or more
                    // than one counts as failure.
                    success = (SqlCommandEx.ExecuteNonQueryWithRetry(cmd, o) == 1);
                }
            }
            catch (Exception ex)
            {
                DbCommon.HandleException(ex, o);
            }

            return success;
        }
    }
}
