namespace MelsaRia.X9SQL
{
    using MelsaRia.X9SQL.Linq;

    namespace Import
    {
        /// <summary>
        /// Daily-resetting cash letter ID such as RET00042.
        /// </summary>
        class CashLetterGenerator : BaseIDGenerator
        {
            #region .: Methods :.

            public CashLetterGenerator()
            {
                CounterType = ECounterType.ResetDaily;
            }

            public override void ValidateFormat(string Format)
            {
                // Do nothing becuase Format is note used for this counter type.
            }

            public override int LastIdFromYesterday()
            {
                using (X9RetryDataContext dbData = new X9RetryDataContext(DBConnection))
                {
                    return (int)dbData._fnLastCLIDFromYesterday();
                }
            }

            /// <summary>
            /// Five-digit padding; above 99999 the ID gets longer rather than wrapping.
            /// </summary>
            public override string GenerateID()
            {
                // This will generate a sting like the following: RET00001, RET00010, ... RET99999 are the Check Cash Letter IDs
                return string.Format("RET{0:00000}", GetCounter());
            }
            #endregion
        }
    }
}
