/*
 * Holds the print settings that every formatter shares: tray choices, front and back offsets and
 * scaling, density, the RNL flag, the work and log folders and an optional output-file
 * destination. Its static constructor hooks AssemblyResolve for the whole AppDomain, so every
 * failed assembly lookup is answered with the executing assembly. The WorkDirectory setter also
 * writes the static x9Folder work and log folders. Setting it on any instance therefore changes
 * those folders for all code that reads x9Folder.
 */
using System;
using System.Drawing;
using System.IO;
using System.Reflection;

namespace MelsaRia.IRDPrint.Formatters
{
    public abstract class x9BASE
    {
        static x9BASE()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
        }

        /// <summary>
        /// Answers every request with the assembly this code lives in, whatever assembly args
        /// names.
        /// </summary>
        static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            return Assembly.GetExecutingAssembly();
        }

        private string _WorkDirectory = null;

        protected x9BASE()
        {
            MainTray = x9Tray.Default;
            SeparatorTray = x9Tray.Default;
            // Written to the field directly, bypassing the setter, so a new instance reports an
            // empty string rather than null.
            m_outputToFileDestination = "";
            BackSideOffsets = new PointF(0, 0);
            BackSideScaling = new PointF(1, 1);
            FrontSideOffsets = new PointF(0, 0);
            FrontSideScaling = new PointF(1, 1);
            PrinterType = PrinterType.Generic; // just to be explicit
            PrintDensity = 0;
            IsRNL = false;
        }

        public PointF BackSideOffsets { get; set; }
        public PointF BackSideScaling { get; set; }
        public PointF FrontSideOffsets { get; set; }
        public PointF FrontSideScaling { get; set; }
        internal PrinterType PrinterType { get; set; }

        public int PrintDensity { get; set; }

        public bool AutoCleanUp { get; set; }

        public string WorkDirectory
        {
            get
            {
                return _WorkDirectory;
            }
            set
            {
                // Order matters: this setter overwrites LogDirectory, so a log folder assigned
                // before WorkDirectory is lost and must be set afterwards.
                MelsaRia.IRDPrint.x9Out.x9Folder.WorkDirectory = value;
                MelsaRia.IRDPrint.x9Out.x9Folder.LogDirectory = MelsaRia.IRDPrint.x9Out.x9Folder.WorkDirectory;

                // Read back from x9Folder, so the stored value is whatever that static property
                // holds after the assignment.
                _WorkDirectory = MelsaRia.IRDPrint.x9Out.x9Folder.WorkDirectory;
                this.LogDirectory = MelsaRia.IRDPrint.x9Out.x9Folder.WorkDirectory;
            }
        }
        public bool IsRNL { get; set; }

        public x9Tray MainTray { get; set; }
        public x9Tray SeparatorTray { get; set; }
        public string MainTrayDescription { get; set; }
        public string SeparatorTrayDescription { get; set; }
        public string LogDirectory { get; set; }

        internal string m_outputToFileDestination = "";
        public string OutputToFileDestination
        {
            get
            {
                return m_outputToFileDestination;
            }
            set
            {
                // Null, empty or whitespace gives null; anything else becomes an absolute path,
                // with a relative one resolved against the current directory.
                if (!string.IsNullOrWhiteSpace(value))
                {
                    m_outputToFileDestination = Path.GetFullPath(value);
                }
                else
                {
                    m_outputToFileDestination = null;
                }
            }
        }
    }
}
