// A stand-in for mscorcfg.dll, the .NET Framework configuration tool's library that WinDump loads
// from its folder to read the global assembly cache. Only the one member that WinDump calls is
// here, and it reads the GAC of the running Mono, which sits beside the folder of its mscorlib.
using System.Collections;
using System.IO;
using System.Reflection;

namespace Microsoft.CLRAdmin
{
    public static class Fusion
    {
        /// <summary>
        /// Adds to the list an AssemblyName (Name, Version, FullName) for each assembly in the
        /// global assembly cache. WinDump asks for the GAC, flag 2, the only cache listed here.
        /// </summary>
        public static void ReadCache(ArrayList alAssems, uint nFlag)
        {
            string mono = Path.GetDirectoryName(Path.GetDirectoryName(typeof(object).Assembly.Location));
            foreach (string file in Directory.GetFiles(Path.Combine(mono, "gac"), "*.dll", SearchOption.AllDirectories))
                alAssems.Add(AssemblyName.GetAssemblyName(file));
        }
    }
}
