// The host's part of building a corridor: for a subassembly class of a loaded assembly, the host
// creates the wrapper (the classes are internal: it reaches them by reflection, as Civil 3D does)
// and calls GetLogicalNames, GetInputParameters, GetOutputParameters and Draw in that order.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Host
{
    internal static class Subassembly
    {
        private static readonly string[] Calls = { "GetLogicalNames", "GetInputParameters", "GetOutputParameters", "Draw" };

        public static void BuildCorridor(IEnumerable<Assembly> plugins, string className)
        {
            Type type = plugins.Select(a => a.GetType("Subassembly." + className, false)).FirstOrDefault(t => t != null);
            if (type == null)
            {
                Console.WriteLine("No subassembly " + className + " in the loaded assemblies.");
                return;
            }
            object wrapper;
            try
            {
                wrapper = Activator.CreateInstance(type, true);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Subassembly " + className + " could not be created: " + Program.Describe(ex));
                return;
            }
            foreach (string call in Calls)
            {
                try
                {
                    type.GetMethod(call).Invoke(wrapper, null);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(call + " failed: " + Program.Describe(ex));
                }
            }
        }
    }
}
