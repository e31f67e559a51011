namespace MelsaRia.X9SQL
{
    using MelsaRia.X9SQL.Linq;

    namespace Import
    {
        /// <summary>
        /// Daily-resetting bundle ID such as RET0000003.
        /// </summary>
        class BundleIDGenerator : BaseIDGenerator
        {
            #region .: Methods :.

            public BundleIDGenerator()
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
                    return (int)dbData._fnLastBundleIDFromYesterday();
                }
            }

            /// <summary>
            /// The 0000000 pattern pads to seven digits but does not truncate, so counters above
            /// 9999999 give longer IDs.
            /// </summary>
            public override string GenerateID()
            {
                // This will generate a sting like the following: RET0000001, RET0000010, RET0000100, ... are the Bundle IDs
                return string.Format("RET{0:0000000}", GetCounter());
            }
            #endregion
        }
    }
}
