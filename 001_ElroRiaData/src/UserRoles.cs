/*
 * Defines the role name strings and a map from group names to those roles.
 */
using System;
using System.Collections.Generic;

namespace ElroRia.Data
{
    /// <summary>
    /// The map compares keys ordinal ignoring case, so UserManager's upper-cased name ADMINGROUP
    /// still finds Admin.
    /// </summary>
    public static class UserRoles
    {
        public const string ViewOnly = "ViewOnly";
        public const string Review = "ReviewUser";
        public const string Admin = "Admin";

        //  Also make a dictionary of groups to user roles.
        public readonly static IDictionary<string, string> GroupRoleMappings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            {"ViewOnlyGroup",ViewOnly},
            {"ReviewGroup",Review},
            {"AdminGroup",Admin}
        };

    }
}
