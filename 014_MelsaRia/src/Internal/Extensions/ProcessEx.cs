using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace MelsaRia.Internal.Extensions
{
    internal static class ProcessEx
    {
        /// <summary>A module loaded in the process; ModuleName is its file with the path (what X9Lib's callers read).</summary>
        internal class LoadedModule
        {
            public string ModuleName;
        }

        /// <summary>
        /// The modules loaded in the process. Under Mono on Linux a ProcessModule names the program
        /// for every module, so the mapped files come from /proc/&lt;pid&gt;/maps there.
        /// </summary>
        internal static IEnumerable<LoadedModule> CurrentModules(Process process)
        {
            var maps = $"/proc/{process.Id}/maps";
            var files = File.Exists(maps)
                ? File.ReadLines(maps).Select(l => l.IndexOf('/') is var at && at >= 0 ? l.Substring(at) : null).Where(File.Exists)
                : process.Modules.Cast<ProcessModule>().Select(m => m.FileName);
            return files.Distinct().Select(f => new LoadedModule { ModuleName = f }).ToList();
        }
    }
}
