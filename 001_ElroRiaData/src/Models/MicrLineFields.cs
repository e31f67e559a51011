/*
 * Carries the separate parts of a MICR line, such as routing, account, check number, amount and an
 * optional currency, as EventArgs so it can travel with an event.
 */
using System;
using ElroRia.Data.Types;

namespace ElroRia.Data.Models
{
    public class MicrLineFields : EventArgs
    {
        public string AuxOnUs { get; set; }
        public string Epc { get; set; }
        public string RoutingNumber { get; set; }
        public string OnUs { get; set; }
        /// <summary>
        /// Not nullable, so an amount that was never set reads as 0.
        /// </summary>
        public decimal Amount { get; set; }
        public string CheckNumber { get; set; }
        public string Account { get; set; }
        public string Transcode { get; set; }
        public CurrencyType? Currency { get; set; }

    }
}
