// The host program: a plain console stand-in of Civil 3D. It loads the plug-in assemblies named on
// its command line as NETLOAD does (registers their [CommandMethod]s, calls
// IExtensionApplication.Initialize), then reads typed commands from its input and runs them until
// the input ends. Host commands of its own (HELP, SUBASSEMBLY, ...) stand beside the plug-ins'.
// A .json file on the command line is the drawing it opens (see Drawing.cs); LIST prints its
// objects, SAVE writes it back, VIEW prints the current view, PALETTE acts on the palette shown.
// Prompts and dialogs take their answers from the lines after the command (see CadHost.HostInput).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using CadHost;
using AcadApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Host
{
    public static class Program
    {
        private static readonly Dictionary<string, MethodInfo> PluginCommands = new Dictionary<string, MethodInfo>(StringComparer.OrdinalIgnoreCase);
        private static readonly Dictionary<Type, object> CommandObjects = new Dictionary<Type, object>();
        private static readonly List<Assembly> Plugins = new List<Assembly>();
        private static readonly Dictionary<string, Action<string>> HostCommands = new Dictionary<string, Action<string>>(StringComparer.OrdinalIgnoreCase)
        {
            ["HELP"] = _ => Help(),
            ["NETLOAD"] = arg => NetLoad(arg),
            ["SUBASSEMBLY"] = arg => Subassembly.BuildCorridor(Plugins, arg),
            ["LIST"] = arg => Drawing.List(AcadApp.DocumentManager.MdiActiveDocument.Database, arg),
            ["SAVE"] = arg => Drawing.Save(AcadApp.DocumentManager.MdiActiveDocument.Database, arg),
            ["VIEW"] = _ => PrintView(),
            ["PALETTE"] = arg => HostInput.PaletteCommand(arg),
            ["GRAPH"] = arg => Graph.Run(Plugins, arg),
        };

        [STAThread]
        public static int Main(string[] args)
        {
            Console.OutputEncoding = new UTF8Encoding(false);
            // The subassembly catalogues live in the host's own content folder unless one is given.
            if (Environment.GetEnvironmentVariable("AECCCONTENT_DIR") == null)
                Environment.SetEnvironmentVariable("AECCCONTENT_DIR", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Content"));
            string drawing = args.LastOrDefault(a => a.EndsWith(".json", StringComparison.OrdinalIgnoreCase));
            try
            {
                AcadApp.DocumentManager.Add(drawing == null ? new Database() : Drawing.Load(drawing), drawing ?? "Drawing1");
            }
            catch (System.Exception ex)
            {
                Console.WriteLine("Cannot open " + drawing + ": " + ex.Message);
                return 2;
            }
            HostInput.WatchDialogs();
            (Autodesk.AutoCAD.ApplicationServices.DocumentCollection.ReadDrawing, Autodesk.AutoCAD.ApplicationServices.DocumentCollection.WriteDrawing) = (Drawing.Load, Drawing.Save);
            AppDomain.CurrentDomain.AssemblyResolve += ResolveDependency;
            foreach (string arg in args.Where(a => a != drawing))
            {
                if (!NetLoad(arg))
                    return 2;
            }
            string line;
            while ((line = HostInput.ReadLine()) != null)
            {
                if (line.Length == 0)
                    continue;
                HostInput.NewLine();
                Console.WriteLine("Command: " + line);
                RunCommand(line);
                System.Windows.Forms.Application.DoEvents();
            }
            return 0;
        }

        /// <summary>Loads one plug-in assembly as NETLOAD does.</summary>
        public static bool NetLoad(string path)
        {
            Assembly assembly;
            try
            {
                assembly = Assembly.LoadFrom(Path.GetFullPath(path));
            }
            catch (System.Exception ex)
            {
                Console.WriteLine("NETLOAD failed for " + path + ": " + ex.Message);
                return false;
            }
            Plugins.Add(assembly);
            Type[] types;
            try { types = assembly.GetTypes(); }
            catch (ReflectionTypeLoadException ex) { types = ex.Types.Where(t => t != null).ToArray(); }
            foreach (Type type in types)
            {
                foreach (MethodInfo method in type.GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static))
                {
                    foreach (CommandMethodAttribute command in method.GetCustomAttributes<CommandMethodAttribute>())
                        PluginCommands[command.GlobalName] = method;
                }
            }
            foreach (Type type in types.Where(t => !t.IsAbstract && typeof(IExtensionApplication).IsAssignableFrom(t)))
            {
                try { ((IExtensionApplication)CommandObject(type)).Initialize(); }
                catch (System.Exception ex) { Console.WriteLine("Initialize of " + type.FullName + " failed: " + Describe(ex)); }
            }
            Console.WriteLine("Loaded " + assembly.GetName().Name);
            return true;
        }

        /// <summary>
        /// A plug-in's dependency the runtime cannot bind by its full name (such as the resource
        /// reader its resources name at another version): an assembly already loaded with that
        /// simple name, else the file of that name beside a loaded plug-in.
        /// </summary>
        private static Assembly ResolveDependency(object sender, ResolveEventArgs e)
        {
            string name = new AssemblyName(e.Name).Name;
            Assembly loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.GetName().Name == name);
            string path = Plugins.Select(p => Path.Combine(Path.GetDirectoryName(p.Location), name + ".dll")).FirstOrDefault(File.Exists);
            return loaded ?? (path == null ? null : Assembly.LoadFrom(path));
        }

        /// <summary>Runs one typed command line: a host command or a plug-in's command.</summary>
        public static void RunCommand(string line)
        {
            int space = line.IndexOf(' ');
            string name = space < 0 ? line : line.Substring(0, space);
            string argument = space < 0 ? "" : line.Substring(space + 1).Trim();
            if (HostCommands.TryGetValue(name, out Action<string> hostCommand))
            {
                hostCommand(argument);
                return;
            }
            if (!PluginCommands.TryGetValue(name, out MethodInfo method))
            {
                Console.WriteLine("Unknown command \"" + name.ToUpperInvariant() + "\".");
                return;
            }
            try
            {
                method.Invoke(method.IsStatic ? null : CommandObject(method.DeclaringType), null);
            }
            catch (System.Exception ex)
            {
                Console.WriteLine("Command " + name + " failed: " + Describe(ex));
            }
        }

        /// <summary>One object a command class, as the host keeps for a document.</summary>
        private static object CommandObject(Type type)
        {
            if (!CommandObjects.TryGetValue(type, out object instance))
            {
                instance = Activator.CreateInstance(type, true);
                CommandObjects[type] = instance;
            }
            return instance;
        }

        /// <summary>The message of an error and of each error inside it, without the reflection wrappers.</summary>
        public static string Describe(System.Exception ex)
        {
            var messages = new List<string>();
            for (System.Exception e = ex; e != null; e = e.InnerException)
            {
                if (e is TargetInvocationException)
                    continue;
                messages.Add(e.GetType().Name + ": " + e.Message);
            }
            return string.Join(" <- ", messages);
        }

        private static void PrintView()
        {
            ViewTableRecord view = AcadApp.DocumentManager.MdiActiveDocument.Editor.GetCurrentView();
            Console.WriteLine(FormattableString.Invariant($"View: center {view.CenterPoint}, width {view.Width:0.###}, height {view.Height:0.###}"));
        }

        private static void Help()
        {
            Console.WriteLine("Host commands: " + string.Join(", ", HostCommands.Keys.OrderBy(k => k)));
            Console.WriteLine("Plug-in commands: " + string.Join(", ", PluginCommands.Keys.OrderBy(k => k)));
        }
    }
}
