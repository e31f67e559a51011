/*
 * Carries an ItemWebOrderBy ordering and two boolean flags on top of everything inherited from
 * ItemCriteriaBase, with no logic of its own.
 */
using System;
using System.Data.SqlClient;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    [Serializable]
    public class ItemWebCriteria : ItemCriteriaBase
    {
        public ItemWebOrderBy OrderBy { get; set; }
        public bool IncludePolicyAccountText { get; set; }
        public bool CheckTypeAllNonChecks { get; set; }
    }
}
