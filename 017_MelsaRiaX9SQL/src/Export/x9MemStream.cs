using System.IO;

namespace MelsaRia.X9SQL.Export
{
    /// <summary>
    /// File stream over an image binary: opened for reading by name, or created with its final size
    /// for writing one extracted image.
    /// </summary>
    class x9MemStream : FileStream
    {
        public x9MemStream(string path) : base(path, FileMode.Open, FileAccess.Read, FileShare.Read)
        {
        }

        public x9MemStream(string path, long size) : base(path, FileMode.Create, FileAccess.ReadWrite)
        {
            SetLength(size);
        }
    }
}
