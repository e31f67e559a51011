/*
 * Addendum detail whose X9RecordType override always reports record type 68.
 */
namespace MelsaRia.X9SQL.Query
{
    public class BillerTraceAsAddendumDetail : BaseAddendumDetail
    {
        public override int X9RecordType
        {
            get { return 68; }
        }
    }
}
