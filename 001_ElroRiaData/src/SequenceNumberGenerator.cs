/*
 * Issues sequence numbers built from the time of construction and a per-instance counter, and
 * passes through any positive number it is given.
 */
using System;

namespace ElroRia.Data
{
    public class SequenceNumberGenerator
    {
        private int _sequenceNumberLow;
        private string _sequenceNumberHigh;

        public SequenceNumberGenerator()
        {
            var _dTime = DateTime.Now;
            var timerPattern = DateTime.Now.ToLongTimeString();

            _sequenceNumberHigh = "00" + _dTime.ToString("HH") + _dTime.ToString("mm") + _dTime.ToString("ss");
            _sequenceNumberLow = 1;
        }

        /// <summary>
        /// Example: for an instance built at 14:05:09, a null or non-positive input yields
        /// 1405090000001, then 1405090000002. A positive input is returned unchanged and uses up no
        /// counter value.
        /// </summary>
        public long GetNextSequenceNumber(long? sequence)
        {
            if (!sequence.HasValue || sequence <= 0)
            {
                sequence = Convert.ToInt64(_sequenceNumberHigh + _sequenceNumberLow.ToString("D7"));
                _sequenceNumberLow = _sequenceNumberLow + 1;
            }
            
            return sequence.GetValueOrDefault();
        }
    }
}
