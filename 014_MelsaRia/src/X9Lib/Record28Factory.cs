using MelsaRia.CsvFile.Model;

namespace MelsaRia.X9Lib
{
    internal static class Record28Factory
    {
        /// <summary>An empty record 28 of the given layout.</summary>
        internal static Record28 Create(Record28Type type)
        {
            return new Record28();
        }
    }
}
