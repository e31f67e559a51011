using ElroRia.Data.Models;
using System;
using System.Collections.Generic;
using System.Security.Principal;
using System.Threading;
using ElroRia.Data.Persistence;

namespace ElroRia.Data
{
    /// <summary>
    /// Resolves the signed-in Windows user to an application user and sets the thread principal's
    /// roles from Windows groups.
    /// </summary>
    public class UserManager : BaseRepository
    {
        public UserManager(string connectionString) : base(connectionString)
        {
        }

        public UserManager() : base()
        {
        }


        /// <summary>
        /// Returns the current user based upon the user name.
        /// </summary>
        /// <returns></returns>
        public User GetCurrentUser()
        {
            // Reading the user name also replaces Thread.CurrentPrincipal with group-based roles
            // as a side effect.
            string userName = GetCurrentWindowsUsername();

            if (String.IsNullOrWhiteSpace(userName) == false)
            {
                UserRepository userRepository = new UserRepository(this.ConnectionString);
                return userRepository.GetByName(userName, false);
            }
            else
            {
                throw new Exception("Windows authentication user name cannot be determined.");
            }
        }

        /// <summary>
        /// Returns the current user id based upon the user name.
        /// </summary>
        /// <returns></returns>
        public int? GetCurrentUserId()
        {
            var user = GetCurrentUser();
            // Null when no application user matches the Windows name.
            return user?.Id;
        }
        
        /// <summary>
        /// Run to log the current user in and give them an initial configuration ready to go.
        /// </summary>
        /// <param name="user">Returns a user entity linked to system.</param>
        /// <returns></returns>
        public InstanceConfig LoginCurrentUser(out User user)
        {
            string userName = GetCurrentWindowsUsername();

            if (String.IsNullOrWhiteSpace(userName) == false)
            {
                UserRepository userRepository = new UserRepository(ConnectionString);
                // When this returns null, a configuration is built from the template and the user
                // is added with the default cash letter format.
                user = userRepository.GetByName(userName, updateLoginDate: true);
                InstanceConfig config;

                if (user == null)
                {
                    var instanceConfigRepository = new InstanceConfigRepository(ConnectionString);
                    var cashLetterFormatRepository = new CashLetterFormatRepository(ConnectionString);

                    //  First add an instance config for the new user
                    config = instanceConfigRepository.CreateNewFromTemplate($"{userName} configuration");

                    //  Get the default cashletter format id
                    var cashLetterFormatId = cashLetterFormatRepository.GetDefaultCashLetterFormatId();

                    user = userRepository.Add(userName, config.Id, cashLetterFormatId);
                }
                else
                {
                    var instanceConfigRepository = new InstanceConfigRepository(ConnectionString);
                    config = instanceConfigRepository.Get(user.InstanceId);
                }
                // The user's instance configuration is returned, and the user comes back through
                // the out parameter.
                return config;  
            }
            else
            {
                throw new Exception("Windows authentication user name cannot be determined.  Cannot login current user.");
            }


        }
        /// <summary>
        /// Creates a user for the given windows username.  Also creates an instance based upon the settings in the 
        /// provided windows username.
        /// </summary>
        /// <param name="windowsUsername"></param>
        /// <returns></returns>
        public User CreateUserWithInstanceSettings(string windowsUsername)
        {
            if (String.IsNullOrWhiteSpace(windowsUsername) == false)
            {
                UserRepository userRepository = new UserRepository(ConnectionString);
                var user = userRepository.GetByName(windowsUsername, updateLoginDate: false);

                if (user == null)
                {
                    var instanceConfigRepository = new InstanceConfigRepository(ConnectionString);

                    //  First add an instance config for the new user
                    var config = instanceConfigRepository.CreateNewFromTemplate($"{windowsUsername} configuration");

                    // Unlike login, this path adds the user without a default cash letter format.
                    user = userRepository.Add(windowsUsername, config.Id);
                }
                return user;
            }
            else
            {
                throw new Exception("Windows authentication user name cannot be determined.  Cannot create new user.");
            }

        }

        /// <summary>
        /// Returns the windows user name and assigns the windows roles to the current App Domain
        /// </summary>
        /// <returns></returns>
        public static string GetCurrentWindowsUsername()
        {
            WindowsIdentity idAccess = WindowsIdentity.GetCurrent();
            string[] winGroupCorrespondingRoles = GetGroupCorrespondingRoles(idAccess);
            // Roles come only from groups listed in UserRoles; a Windows user in none of them gets
            // an empty role list.
            Thread.CurrentPrincipal = new GenericPrincipal(idAccess, winGroupCorrespondingRoles);
            return idAccess.Name;
        }

        /// <summary>
        /// Allows us to determine the role that this user should be in.
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        private static string[] GetGroupCorrespondingRoles(WindowsIdentity id)
        {
            List<string> returnValue = new List<string>();
            try
            {
                if (id.Groups != null)
                {
                    foreach (IdentityReference idr in id.Groups)
                    {
                        // Group names are upper-cased before lookup; the mapping ignores case.
                        string groupName = idr.Translate(typeof(NTAccount)).Value.ToUpper();
                        string roleName;
                        if (UserRoles.GroupRoleMappings.TryGetValue(groupName, out roleName))
                        {
                            returnValue.Add(roleName);
                        }
                    }
                }
            }
            catch (NotImplementedException)
            {
                // Mono has no Windows group list (WindowsIdentity.Groups): the process user gets no group roles.
            }
            catch (Exception ex)
            {
                Logger.LogSimpleError(ex, "Unable to get group corresponding roles");
            }

            return returnValue.ToArray();
        }

        private User AddCurrentUserIfNotExists(string userName, int? instanceId)
        {
            User user = null;

            if (String.IsNullOrWhiteSpace(userName) == false)
            {
                var userRepository = new UserRepository(ConnectionString);
                user = userRepository.GetByName(userName, updateLoginDate: false);
                if (user == null)
                {
                    //  If this is a new user, then we need to add a default instance first.
                    if (instanceId == null)
                    {
                        var instanceRepository = new InstanceConfigRepository(ConnectionString);
                        var instance = instanceRepository.CreateNewFromTemplate($"{userName} configuration");
                        instanceId = instance.Id;
                    }

                    // Get the default cash letter format if there is one.
                    var cashLetterFormatRepository = new CashLetterFormatRepository(ConnectionString);
                    var cashLetterFormatId = cashLetterFormatRepository.GetDefaultCashLetterFormatId();

                    user = userRepository.Add(userName, instanceId.GetValueOrDefault(), cashLetterFormatId);
                }
            }


            return user;
        }

        public User GetOrCreateUser(string userName = null, string instanceName = null)
        {
            User user = null;
            var userRepository = new UserRepository(ConnectionString);

            //  Get the current user
            if (String.IsNullOrWhiteSpace(userName))
            {
                // An empty name falls back to the current Windows user, which also sets the thread
                // principal.
                userName = GetCurrentWindowsUsername();
            }
            if (String.IsNullOrWhiteSpace(userName) == false)
            {
                user = userRepository.GetByName(userName, false);
            }
            else
            {
                throw new Exception("Cannot determine windows user name.");
            }
            //  If not exist, add with current default instance
            if (user == null)
            {
                int? instanceId = null;
                if (String.IsNullOrWhiteSpace(instanceName) == false)
                {
                    //  Get the instance id
                    var instanceRepository = new InstanceConfigRepository(ConnectionString);

                    // Throws if no instance has this name, since Id is read from the lookup
                    // directly.
                    instanceId = instanceRepository.GetByName(instanceName).Id;
                }
                user = AddCurrentUserIfNotExists(userName, instanceId);
            }

            return user;
        }

    }
}
