/*
 * Static helpers that range-check a CashEquivalentType and compare two nullable values, treating a
 * missing value as the default.
 */
using ElroRia.Data.Models;

namespace ElroRia.Data.Types
{
    public class CashEquivalentTypes
    {
        public static bool IsValid(CashEquivalentType value)
        {
            // Inclusive bounds on the enum's numeric values, so an integer cast below or above
            // them fails.
            if(value < CashEquivalentType.NotCashEquivalent || value > CashEquivalentType.BankCheck)
            {
                return false;
            }
            return true;
        }

        public static bool AreEqual(CashEquivalentType? value1, CashEquivalentType? value2)
        {
            //  if null, set it to NotCashEquivalent, because this is the default
            if (!value1.HasValue) value1 = CashEquivalentType.NotCashEquivalent;

            // Example: null and NotCashEquivalent compare equal; null and BankCheck do not.
            if (!value2.HasValue) value2 = CashEquivalentType.NotCashEquivalent;

            if (value1 == value2) return true;
            return false;

        }

    }
}
