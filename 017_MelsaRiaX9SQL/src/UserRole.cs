/*
 * Decides whether a Windows principal belongs to named groups. UserInRole either calls
 * IPrincipal.IsInRole, or, when X9Settings.UseWorkaroundForIsInRole is set, looks the user up in a
 * static dictionary that maps each group to its member account names, filled on first use by
 * querying the directory through PrincipalContext. The static cache is shared by every instance
 * and lives until ClearRoles replaces it. Instance properties pair SystemUser with the group names
 * set by X9User.CurrentUserRole. The listing properties call UserInRole once per group on every
 * read, so each read repeats the lookups.
 */
using MelsaRia.Internal;
using MelsaRia.Internal.Extensions;
using System;
using System.Collections.Generic;
using System.DirectoryServices.AccountManagement;
using System.Linq;
using System.Security.Principal;
using System.Text;

namespace MelsaRia.X9SQL
{
    public class UserRole
    {
        internal ConnectionInfo Conn { get; set; }
        internal UserRole(ConnectionInfo conn)
        {
            Conn = conn;
        }

        /// <summary>
        /// Replacing the dictionary makes the next workaround lookup for any role query the
        /// directory again. Roles whose caching failed were never stored, so they are retried on
        /// every call anyway.
        /// </summary>
        public static void ClearRoles()
        {
            m_RoleMembers = new Dictionary<string, string[]>();
        }

        /// <summary>
        /// Fills the cache for one role through a chain of directory steps: context, user, group,
        /// then members. Each step runs only if the previous one succeeded, and a null at any step
        /// leaves ret false with nothing cached. log is passed by ref so the TechyInfo and
        /// Benchmark text written here appears on the caller's logger. Returns true at once for a
        /// role already cached.
        /// </summary>
        private static bool CacheRole(ref DBLogger log, IPrincipal user, string role, string domainName, string userName)
        {
            bool bDomainTraceOn = X9Settings.DomainTraceOn;
            bool ret = true;
            try
            {
                if (m_RoleMembers.ContainsKey(role))
                {
                    return true;
                }

                log.TechyInfo = string.Format("role={0}", role);
                log.ForceTechyInfo = true;

                Benchmark total = new Benchmark();
                StringBuilder foundRole = new StringBuilder();
                log.TechyInfo = string.Format("role={0} domain={1} user={2}", role, domainName, userName);
                // ----------------- get domain of current user
                PrincipalContext ctx = null;
                Benchmark benchmarkPrincipalContext = new Benchmark();
                if (ret)
                {
                    // getting the principal is slow
                    // so cache the role members and remember results
                    ContextType ct = (ContextType)X9Settings.WorkaroundPrincipalContextType;
                    // A failure to build the context is logged but not rethrown, so ctx stays null
                    // and the later steps are skipped.
                    try
                    {
                        ctx = new PrincipalContext(ct, domainName);
                    }
                    catch (Exception ex)
                    {
                        log.LogErrorMessage(ex, string.Format("Unable to get PrincipalContext for ContextType.{0}", ct));
                    }

                    if (bDomainTraceOn)
                    {
                        if (ctx == null)
                        {
                            log.LogInformationMessage("PrincipalContext not found");
                        }
                    }
                }
                benchmarkPrincipalContext.Stop();

                Benchmark benchmarkFindUserByIdentity = new Benchmark();
                UserPrincipal user1 = null;
                ret = ret && (ctx != null);
                // The user lookup only has to succeed. Its result is checked for null and not used
                // otherwise, so an unknown user blocks caching of the whole role.
                if (ret)
                {
                    // getting the principal is slow
                    // so cache the role members and remember results
                    user1 = UserPrincipal.FindByIdentity(ctx, userName);
                    if (bDomainTraceOn)
                    {
                        if (user1 == null)
                        {
                            log.LogInformationMessage("UserPrincipal not found");
                        }
                    }
                }
                benchmarkFindUserByIdentity.Stop();

                GroupPrincipal group = null;
                ret = ret && (user1 != null);
                Benchmark benchmarkFindGroupByIdentity = new Benchmark();
                if (ret)
                {
                    group = GroupPrincipal.FindByIdentity(ctx, role);
                    benchmarkFindGroupByIdentity.Stop();
                    if (bDomainTraceOn)
                    {
                        if (group == null)
                        {
                            log.LogInformationMessage("GroupPrincipal not found");
                        }
                    }
                }
                benchmarkFindGroupByIdentity.Stop();

                Benchmark benchmarkGetMembers = new Benchmark();
                ret = ret && (group != null);
                if (ret)
                {
                    // execution of GetMembers is slow
                    // so cache the role members and remember results

                    using (PrincipalSearchResult<Principal> results = group.GetMembers(true))
                    {
                        // GetMembers(true) walks nested groups recursively, so members of
                        // subgroups are stored as direct members of the role.
                        foundRole.AppendFormat(" {0} Group Members:", results.Count());
                        List<string> members = new List<string>();
                        foreach (Principal p in results)
                        {
                            members.Add(p.SamAccountName);
                        }
                        // Only SamAccountName values are stored, without a domain. This matches
                        // the domain-less userName that UserInRole extracts.
                        m_RoleMembers.Add(role, members.ToArray());
                    }
                    benchmarkGetMembers.Stop();
                    log.TechyInfo += foundRole.ToString();
                }
                benchmarkGetMembers.Stop();

                // Durations of the individual steps are recorded even when the chain stopped
                // early. In that case the skipped steps show only the time between their creation
                // and their Stop.
                log.Benchmark = string.Format("TotalCache:{0} PrincipalContext:{1} FindUserByIdentity:{2} FindGroupByIdentity:{3} FindUserInGetMembers:{4}",
                    total.Duration,
                    benchmarkPrincipalContext.Duration,
                    benchmarkFindUserByIdentity.Duration,
                    benchmarkFindGroupByIdentity.Duration,
                    benchmarkGetMembers.Duration);
            }
            catch (Exception ex)
            {
                // Any directory exception leaves the role uncached, so the next call for the same
                // role tries again.
                ret = false;
                log.LogErrorMessage(ex, string.Format("Error getting principal context for Domain {0} User {1} in Role {2}", domainName, userName, role));
            }
            return ret;
        }

        /// <summary>
        /// Answers membership from the cached member list instead of calling IsInRole, caching the
        /// role first if needed. When caching fails the role stays absent from the dictionary and
        /// the result is false.
        /// </summary>
        private static bool UserInRoleWorkaround(IPrincipal user, string role, string domainName, string userName)
        {
            bool bDomainTraceOn = X9Settings.DomainTraceOn;
            bool ret = false;
            // workaround for slow performance of IPrincipal.IsInRole() when no network/domain/vpn is available
            DBLogger log = new DBLogger();
            try
            {
                log.TechyInfo = string.Format("role={0}", role);
                log.ForceTechyInfo = true;

                Benchmark total = new Benchmark();
                StringBuilder foundRole = new StringBuilder();
                log.TechyInfo = string.Format("role={0} domain={1} user={2}", role, domainName, userName);
                // ----------------- get domain of current user

                // its too slow to call principal in line so check if cached
                // if not then cache it while we have the chance
                if (!m_RoleMembers.ContainsKey(role))
                {
                    // log goes in by ref so CacheRole's benchmark string ends up on this logger
                    // and can be prefixed with the total below.
                    if (CacheRole(ref log, user, role, domainName, userName))
                    {
                        if (bDomainTraceOn)
                        {
                            log.LogInformationMessage(
                                string.Format("User {0} in {1} cached", userName, domainName));
                        }
                    }
                    else
                    {
                        if (bDomainTraceOn)
                        {
                            log.LogInformationMessage(string.Format("User {0} in {1} not cached",
                                userName, domainName));
                        }
                    }
                }
                else
                {
                    if (bDomainTraceOn)
                    {
                        log.LogInformationMessage(string.Format("Using existing cache for User {0} in {1}",
                            userName, domainName));
                    }
                }

                // may not get cache results for all roles

                if (m_RoleMembers.ContainsKey(role))
                {
                    // A linear scan of the cached names, stopping at the first match.
                    foreach (string r in m_RoleMembers[role])
                    {
                        foundRole.AppendFormat("{0} ", r);
                        // The comparison is exact and case-sensitive. A cached "User1" does not
                        // match a userName of "user1".
                        if (userName == r)
                        {
                            ret = true;
                            break;
                        }
                    }
                }

                if (bDomainTraceOn)
                {
                    // When the cache already existed, CacheRole did not run, so the logger's
                    // Benchmark holds whatever it was before and only the total is prefixed.
                    log.Benchmark = string.Format("Total:{0} ", total.Duration) + log.Benchmark;
                    if (ret)
                    {
                        log.LogInformationMessage(string.Format("User {0} found in {1}", userName, role));
                    }
                    else
                    {
                        log.LogInformationMessage(string.Format("User NOT {0} found in {1}",
                            userName, role));
                    }
                }
            }
            catch (Exception ex)
            {
                ret = false;
                log.LogErrorMessage(ex, string.Format("Error getting principal context for Domain {0} User {1} in Role {2}", domainName, userName, role));
            }
            return ret;
        }

        internal IPrincipal SystemUser { get; set; }

        /// <summary>
        /// Each of these role properties runs a fresh UserInRole check on every read. A null or
        /// empty group name yields false.
        /// </summary>
        public bool IsSuperUser
        {
            get
            {
                return UserInRole(SystemUser, SuperUserGroup);
            }
        }
        public bool IsAdminUser
        {
            get
            {
                return UserInRole(SystemUser, AdminUserGroup);
            }
        }
        public bool IsUser
        {
            get
            {
                return UserInRole(SystemUser, UserGroup);
            }
        }
        public bool IsReadOnlyUser
        {
            get
            {
                return UserInRole(SystemUser, ReadOnlyUserGroup);
            }
        }
        public bool IsRemoveFileUser
        {
            get
            {
                return UserInRole(SystemUser, RemoveFileUserGroup);
            }
        }
        /// <summary>
        /// An ItemCategoryID with no matching business unit means the user is not a member.
        /// </summary>
        public bool IsBusinessUnitUser(Int32 ItemCategoryID)
        {
            BusinessUnit bu = XmlBusinessUnits.GetBusinessUnit(ItemCategoryID);
            if (bu == null)
            {
                return false;
            }
            return UserInRole(SystemUser, bu.UserGroup);
        }
        public bool IsBusinessUnitSuperUser(Int32 ItemCategoryID)
        {
            Int32 WorkingItemCategoryID = ItemCategoryID;
            // note complete and redeposit are virtual companies
            // need to map it to our company
            if (ItemCategoryID == X9Settings.RoutingRules.CompleteItemCategoryID ||
                ItemCategoryID == X9Settings.RoutingRules.RedepositOrReturnItemCategoryID)
            {
                WorkingItemCategoryID = X9Settings.RoutingRules.SavingsAndCheckingItemCategoryID;
            }
            BusinessUnit bu = XmlBusinessUnits.GetBusinessUnit(WorkingItemCategoryID);
            if (bu == null)
            {
                return false;
            }
            return UserInRole(SystemUser, bu.SuperUserGroup);
        }
        /// <summary>
        /// Static, so it can be called without an instance. It returns false without any lookup for
        /// an empty role, a null user or identity, an unauthenticated identity, or the literal role
        /// "NA". Errors are logged and turned into false, never thrown.
        /// </summary>
        public static bool UserInRole(IPrincipal user, string role)
        {
            DBLogger log = new DBLogger();
            bool bDomainTraceOn = X9Settings.DomainTraceOn;
            bool ret = false;
            try
            {
                if (string.IsNullOrEmpty(role))
                {
                    return false;
                }
                if (user == null)
                {
                    return false;
                }
                if (user.Identity == null)
                {
                    return false;
                }
                if (!user.Identity.IsAuthenticated)
                {
                    return false;
                }
                if (role == "NA")
                {
                    return false;
                }

                // check if user is domain user or local machine user
                // domain user will look like domain\user
                // local machine user has no domain part, so use Environment.UserDomainName

                string[] nameParts = user.Identity.Name.Split('\\');
                string domainName = nameParts.Length > 1 ? nameParts[0] : Environment.UserDomainName;
                string userName = nameParts.Length >= 2 ? nameParts[1] : user.Identity.Name;

                // The workaround path returns directly and never falls through to IsInRole, even
                // when the cache cannot be filled.
                if (X9Settings.UseWorkaroundForIsInRole)
                {
                    return UserInRoleWorkaround(user, role, domainName, userName);
                }

                // This inner catch keeps IsInRole failures apart from the outer ones. They are
                // logged only when domain tracing is on, while the outer catch always logs.
                try
                {
                    Benchmark benchmark = new Benchmark();
                    ret = user.IsInRole(role);
                    log.Benchmark = benchmark.Duration;
                    if (bDomainTraceOn)
                    {
                        if (ret)
                        {
                            log.LogInformationMessage(string.Format("User {0} found in {1} using IsInRole", userName, role));
                        }
                        else
                        {
                            log.LogInformationMessage(string.Format("User NOT {0} found in {1} using IsInRole",
                                userName, role));
                        }
                    }
                    return ret;
                }
                catch (Exception IsInRoleError)
                {
                    if (bDomainTraceOn)
                    {
                        log.LogErrorMessage(IsInRoleError, string.Format("User NOT {0} found in {1} using IsInRole",
                            userName, role));
                    }
                    // system error is it user name or something else
                    ret = false;
                }
            }
            catch (Exception ex)
            {
                log.LogErrorMessage(ex, "Error with user in role" + role);
                ret = false;
            }
            return ret;
        }

        /// <summary>
        /// Keyed by role name exactly as passed, so the same group under different spellings is
        /// cached separately.
        /// </summary>
        private static Dictionary<string, string[]> m_RoleMembers = new Dictionary<string, string[]>();

        internal string UserGroup { get; set; }
        internal string ReadOnlyUserGroup { get; set; }
        internal string SuperUserGroup { get; set; }
        internal string AdminUserGroup { get; set; }
        internal string RemoveFileUserGroup { get; set; }

        /// <summary>
        /// Joins the MemberGroups entries with ", ", giving an empty string when the user is in no
        /// group.
        /// </summary>
        public string MemberGroupText
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                foreach (string r in MemberGroups)
                {
                    if (sb.Length != 0)
                    {
                        sb.Append(", ");
                    }
                    sb.Append(r);
                }
                return sb.ToString();
            }
        }
        /// <summary>
        /// Applies InsertSpacesBeforeCaps to each MemberGroupTypes entry before joining the entries
        /// with ", ".
        /// </summary>
        public string MemberGroupTypeText
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                foreach (string r in MemberGroupTypes)
                {
                    if (sb.Length != 0)
                    {
                        sb.Append(", ");
                    }
                    sb.Append(r.InsertSpacesBeforeCaps());
                }
                return sb.ToString();
            }
        }

        /// <summary>
        /// Joins the FullName of each business unit category the user belongs to.
        /// </summary>
        public string BusinessUnitMemberGroupText
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                foreach (ItemCategory r in BusinessUnitMemberGroups)
                {
                    if (sb.Length != 0)
                    {
                        sb.Append(", ");
                    }
                    sb.Append(r.FullName);
                }
                return sb.ToString();
            }
        }

        /// <summary>
        /// A null group value gives only the spaced name. Otherwise the group value follows the
        /// name in parentheses.
        /// </summary>
        private string FormatGroup(string groupName, string groupValue)
        {
            if (groupValue == null)
            {
                return groupName.InsertSpacesBeforeCaps();
            }
            return string.Format("{0} ({1})", groupName.InsertSpacesBeforeCaps(), groupValue);
        }
        /// <summary>
        /// The order is fixed: ReadOnly, SuperUser, AdminUser, User, RemoveFileUser, then business
        /// units. Business units are included only when BusinessQueuesAndRouting is on, and a user
        /// in both of a unit's groups gets two entries for it.
        /// </summary>
        public List<string> MemberGroups
        {
            get
            {
                List<string> x = new List<string>();
                if (IsReadOnlyUser)
                {
                    x.Add(FormatGroup("ReadOnly", ReadOnlyUserGroup));
                }
                if (IsSuperUser)
                {
                    x.Add(FormatGroup("SuperUser", SuperUserGroup));
                }
                if (IsAdminUser)
                {
                    x.Add(FormatGroup("AdminUser", AdminUserGroup));
                }
                if (IsUser)
                {
                    x.Add(FormatGroup("User", UserGroup));
                }
                if (IsRemoveFileUser)
                {
                    x.Add(FormatGroup("RemoveFileUser", RemoveFileUserGroup));
                }

                if (X9Settings.BusinessQueuesAndRouting)
                {
                    foreach (BusinessUnit bu in X9Settings.BusinessUnits)
                    {
                        if (UserInRole(SystemUser, bu.UserGroup))
                        {
                            x.Add(FormatGroup(string.Format("{0}User", X9Settings.GetItemCategoryFullName(bu.ItemCategoryID)), bu.UserGroup));
                        }
                        if (UserInRole(SystemUser, bu.SuperUserGroup))
                        {
                            x.Add(FormatGroup(string.Format("{0}SuperUser", X9Settings.GetItemCategoryFullName(bu.ItemCategoryID)), bu.SuperUserGroup));
                        }
                    }
                }
                return x;
            }
        }

        /// <summary>
        /// Business units are listed here whatever the BusinessQueuesAndRouting setting is, unlike
        /// in MemberGroups.
        /// </summary>
        public List<string> MemberGroupTypes
        {
            get
            {
                List<string> x = new List<string>();
                if (IsReadOnlyUser)
                {
                    x.Add("Read Only");
                }
                if (IsSuperUser)
                {
                    x.Add("Super User");
                }
                if (IsAdminUser)
                {
                    x.Add("Admin User");
                }
                _ = IsUser;
                if (IsRemoveFileUser)
                {
                    x.Add("Remove File User");
                }
                foreach (BusinessUnit bu in X9Settings.BusinessUnits)
                {
                    if (UserInRole(SystemUser, bu.UserGroup))
                    {
                        x.Add(string.Format("{0} User", X9Settings.GetItemCategoryFullName(bu.ItemCategoryID)));
                    }
                    if (UserInRole(SystemUser, bu.SuperUserGroup))
                    {
                        x.Add(string.Format("{0} Super User", X9Settings.GetItemCategoryFullName(bu.ItemCategoryID)));
                    }
                }
                return x;
            }
        }

        /// <summary>
        /// Each business unit is added at most once: the super-user check runs only if the
        /// user-group check failed. A null BusinessUnits gives an empty list.
        /// </summary>
        public List<ItemCategory> BusinessUnitMemberGroups
        {
            get
            {
                List<ItemCategory> x = new List<ItemCategory>();
                if (X9Settings.BusinessUnits != null)
                {
                    foreach (BusinessUnit bu in X9Settings.BusinessUnits)
                    {
                        if (UserInRole(SystemUser, bu.UserGroup) ||
                            UserInRole(SystemUser, bu.SuperUserGroup))
                        {
                            x.Add(X9Settings.GetItemCategory(bu.ItemCategoryID));
                        }
                    }
                }
                return x;
            }
        }
    }
}
