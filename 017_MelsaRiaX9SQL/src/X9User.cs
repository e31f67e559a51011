/*
 * Binds a database connection to user operations. Most members forward to DbUser with options
 * built from Conn. CurrentUserRole instead builds a UserRole from a principal and the configured
 * group names.
 */
using System;
using System.Collections.Generic;
using System.Security.Principal;

namespace MelsaRia.X9SQL
{
    public class X9User
    {
        public ConnectionInfo Conn { get; set; }
        public X9User(ConnectionInfo conn)
        {
            Conn = conn;
        }
        public X9User(string connection)
        {
            Conn = new ConnectionInfo(connection);
        }
        /// <summary>
        /// Only stores the principal and group names. No directory or IsInRole lookup happens until
        /// one of the returned object's role properties is read.
        /// </summary>
        public UserRole CurrentUserRole(
            IPrincipal SystemUser, 
            string userGroup,
            string superUserGroup,
            string adminUserGroup,
            string readOnlyUserGroup,
            string removeFileUserGroup)
        {
            UserRole role = new UserRole(Conn)
            {
                SystemUser = SystemUser,
                UserGroup = userGroup,
                SuperUserGroup = superUserGroup,
                ReadOnlyUserGroup = readOnlyUserGroup,
                AdminUserGroup = adminUserGroup,
                RemoveFileUserGroup = removeFileUserGroup
            };
            return role;
        }
        /// <summary>
        /// Computed on each read by querying the database, with no caching. The same call is made
        /// by GetCurrentUser.
        /// </summary>
        public UserInfo CurrentUser
        {
            get
            {
                return DbUser.GetCurrentUser(Conn);
            }
        }
        public UserInfo GetUserByName(string userName)
        {
            return DbUser.GetUserByName(DbCommon.GetOptions(Conn), userName);
        }
        public UserInfo GetUser(Int32 id)
        {
            return DbUser.GetUser(DbCommon.GetOptions(Conn), id);
        }
        public bool Update(UserInfo user)
        {
            return DbUser.Update(DbCommon.GetOptions(Conn), user);
        }
        public List<UserInfo> GetUsers
        {
            get
            {
                return DbUser.GetUsers(DbCommon.GetOptions(Conn));
            }
        }
        public UserInfo GetCurrentUser()
        {
            return DbUser.GetCurrentUser(Conn);
        }
        /// <summary>
        /// Turns a null ID from DbUser into an exception, so callers always get either a real ID or
        /// a throw.
        /// </summary>
        public Int32 GetCurrentUserID()
        {
            Int32? id = DbUser.GetUserID(Conn);
            if (id == null)
            {
                throw new Exception("Unable to get current user id");
            }
            return id.Value;
        }
        /// <summary>
        /// This method and SetServiceUser build options with the parameterless DbCommon.GetOptions
        /// rather than from Conn.
        /// </summary>
        public void SetWebsiteUser(Int32 userid)
        {
            DbVersion.UpdateWebsiteUser(DbCommon.GetOptions(), userid);
        }
        public void SetServiceUser(Int32 userid)
        {
            DbVersion.UpdateServiceUser(DbCommon.GetOptions(), userid);
        }

    }
}
