/*
 * Gives each exception focus category a fixed integer value, with All as zero.
 */
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    public enum SingleExceptionFocus
    {
        All = 0,
        Micr = 1,
        Amount = 2,
        Image = 3,
        Duplicate = 4,
        Account = 5
    }
}
