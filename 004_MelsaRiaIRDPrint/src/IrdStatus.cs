using System.IO;

namespace MelsaRia.IRDPrint
{
    /// <summary>
    /// Counters of one TIF print run: bundles started, fronts in the current bundle, pages written.
    /// </summary>
    public class IrdStatus
    {
        public int BundleCount { get; set; }

        public int FrontCount { get; set; }

        public int Count { get; set; }
    }

    /// <summary>
    /// Keeps the IrdStatus of a run in the file IrdStatus.txt of the work folder, so that every
    /// output opened during the run counts on from the same numbers.
    /// </summary>
    public class IrdStatusFile
    {
        private readonly string m_path;

        public IrdStatusFile(string folder)
        {
            m_path = Path.Combine(folder, "IrdStatus.txt");
        }

        public IrdStatus Get()
        {
            IrdStatus s = new IrdStatus();
            if (File.Exists(m_path))
            {
                string[] v = File.ReadAllText(m_path).Split(',');
                s.BundleCount = int.Parse(v[0]);
                s.FrontCount = int.Parse(v[1]);
                s.Count = int.Parse(v[2]);
            }
            return s;
        }

        public void Save(IrdStatus status)
        {
            File.WriteAllText(m_path, status.BundleCount + "," + status.FrontCount + "," + status.Count);
        }
    }
}
