using System;


namespace MelsaRia.X9SQL.Import
{
    /// <summary>
    /// Produces four-digit bundle numbers from a continuous counter; the format string is ignored.
    /// </summary>
    internal class BundleSeqGenerator : BaseIDGenerator
    {
        #region Constructors
        public BundleSeqGenerator()
        {
            this.CounterType = ECounterType.Continuous;
        }
        #endregion

        public override void ValidateFormat(string Format)
        {
            // do nothing for generating bundle number
        }

        public override int LastIdFromYesterday()
        {
            // Bundle numbers never restart from the previous day's last ID, so this path always
            // throws.
            throw new Exception("LastIdFromYesterday() should not be called for BundleGenerator");
        }

        public override string GenerateID()
        {
            // simply generate a counter in 4-digit format for the bundle sequence
            return String.Format("{0:0000}", GetCounter());

        }
    }


}
