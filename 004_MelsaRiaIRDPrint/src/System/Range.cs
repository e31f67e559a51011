namespace System
{
    /// <summary>
    /// A range of cash letters, bundles or items, from Start to End.
    /// </summary>
    public class Range
    {
        public Range(int start, int end)
        {
            Start = start;
            End = end;
        }

        public int Start { get; private set; }

        public int End { get; private set; }
    }
}
