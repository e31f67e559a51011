using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace MelsaRia.Internal.Extensions
{
    internal static class ProcessEx
    {
        /// <summary>The modules loaded in the process.</summary>
        internal static IEnumerable<ProcessModule> CurrentModules(Process process)
        {
            return process.Modules.Cast<ProcessModule>().ToList();
        }
    }
}
