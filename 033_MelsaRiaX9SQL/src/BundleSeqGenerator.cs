/*
 * Turns a continuous counter into a zero-padded sequence of at least four digits; GenerateID
 * formats GetCounter's value, so ID must be set first.
 */
namespace MelsaRia.X9SQL
{
    using System;
    using MelsaRia.X9SQL.Linq;

    namespace Import
    {
        class BundleSeqGenerator : BaseIDGenerator
        {
            #region .: Methods :.

            public BundleSeqGenerator()
            {
                CounterType = ECounterType.Continuous;
            }

            public override void ValidateFormat(string Format)
            {
                // Do nothing becuase Format is note used for this counter type.
            }

            public override int LastIdFromYesterday()
            {
                // Init only calls this when CounterType is ResetDaily, which the constructor does
                // not set.
                throw new Exception("LastIdFromYesterday() should not be called for BundleGenerator");
            }

            public override string GenerateID()
            {
                // Example: 7 gives "0007", and 12345 keeps all five digits.
                return string.Format("{0:0000}", GetCounter());
            }
            #endregion
        }
    }
}
