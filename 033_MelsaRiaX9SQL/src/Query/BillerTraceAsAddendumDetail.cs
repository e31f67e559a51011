using MelsaRia.Interfaces;

namespace MelsaRia.X9SQL.Query
{
    /// <summary>
    /// Addendum detail row for biller trace data, linked to X9 record type 68.
    /// </summary>
    public class BillerTraceAsAddendumDetail : BaseAddendumDetail
    {
        /// <summary>
        /// Gets the type of the X9 record.
        /// </summary>
        /// <value>
        /// The type of the X9 record.
        /// </value>
        public override int X9RecordType
        {
            get
            {
                return 68;
            }
        }
    }
}
