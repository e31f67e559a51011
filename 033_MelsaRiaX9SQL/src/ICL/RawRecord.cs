/*
 * A plain holder pairing a record type and file position with raw bytes, an ID and string fields.
 */
using System.Collections.Generic;

namespace MelsaRia.X9SQL.ICL
{
    internal class RawRecord
    {
        public long FilePosition { get; set; }
        public string RecordType { get; set; }
        public byte[] Buf { get; set; }
        public long ID { get; set; }
        public List<string> Data { get; set; }
    }
}
