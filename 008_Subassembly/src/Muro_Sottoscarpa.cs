/*
 * Builds or reuses a compiled proxy assembly and forwards four instance calls to it by reflection.
 * The static constructor runs first: it rebuilds the proxy DLL when the DLL is missing or older
 * than the template, and otherwise keeps the existing file. A rebuild fills placeholders in the
 * template text and compiles it to the DLL path. InitializeMethods then loads that DLL and stores
 * the method handles and a single proxy instance in static fields, which Draw and the three Get
 * methods use.
 */
namespace Subassembly
{
    #region Imports

    using System;
    using System.CodeDom.Compiler;
    using System.IO;
    using System.Reflection;

    using Autodesk.SubassemblyComposer.CivilRuntime;
    using Autodesk.SubassemblyComposer.CivilRuntime.Logging;

    using Point2D = Autodesk.SubassemblyComposer.CivilRuntime.Primitive.Point2D;
    using Point3D = Autodesk.SubassemblyComposer.CivilRuntime.Primitive.Point3D;
    using Vector2D = Autodesk.SubassemblyComposer.CivilRuntime.Primitive.Vector2D;
    using Vector3D = Autodesk.SubassemblyComposer.CivilRuntime.Primitive.Vector3D;
    using Size2D = Autodesk.SubassemblyComposer.CivilRuntime.Primitive.Size2D;
    using Rectangle2D = Autodesk.SubassemblyComposer.CivilRuntime.Primitive.Rectangle2D;
    using Orientation = Autodesk.SubassemblyComposer.CivilRuntime.Primitive.Orientation;
    using EnumLane = Autodesk.SubassemblyComposer.CivilRuntime.Enum.Lane;
    using EnumSide = Autodesk.SubassemblyComposer.CivilRuntime.Enum.Side;

    #endregion

    internal class Muro_Sottoscarpa
    {
        /// <summary>
        /// Runs once per application domain, before the first use of the class, so the proxy is
        /// built and loaded at most once per domain.
        /// </summary>
        static Muro_Sottoscarpa()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            // The DLL path is next to this assembly, but the template is looked up in the host
            // executable's folder, so the two folders can differ.
            string currentPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string proxyDll = Path.Combine(currentPath, "52bdef1ab9b7462da077d4c4a5a4c673_Proxy.dll");

            string startupPath = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string templateProxyCodesPath = Path.Combine(startupPath, "ProxyDllTemplate.tpl");

            bool shouldRecompile = false;

            // A missing DLL forces a rebuild. An existing DLL is rebuilt only when the template
            // exists and was written later. For example, a DLL written at 10:00 and a template
            // saved at 10:05 gives a rebuild.
            if (!File.Exists(proxyDll))
            {
                shouldRecompile = true;
            }
            else
            {
                if (File.Exists(templateProxyCodesPath))
                {
                    DateTime proxyLastModified = File.GetLastWriteTime(proxyDll);
                    DateTime templateLastModified = File.GetLastWriteTime(templateProxyCodesPath);

                    if (proxyLastModified < templateLastModified)
                    {
                        shouldRecompile = true;
                    }
                }
                else
                {
                    // Proxy exists but template is missing: keeps and loads the existing DLL.
                    shouldRecompile = false;
                }
            }

            if (shouldRecompile)
            {
                string source = File.ReadAllText(templateProxyCodesPath);

                // The class-name replacement must match the type name that InitializeMethods asks
                // for, or the type lookup throws.
                source = source.Replace("%SubassemblyClassName_Proxy%", "Muro_Sottoscarpa");
                source = source.Replace("%XamlFileName_Proxy%", "52bdef1ab9b7462da077d4c4a5a4c673");
                source = source.Replace("%Version_Proxy%", "13.5.1125.0");

                string sfGlyphsDLL = "System.Windows.Forms.dll";
                string csharpDll = "Microsoft.CSharp.dll";
                string systemDll = "System.dll";
                // References are given as bare file names, which the compiler resolves itself.
                string[] assemblies = new string[] { sfGlyphsDLL, csharpDll, systemDll };

                // The old DLL is removed before compiling, so if compilation throws, no DLL is
                // left and the next load of the class tries to rebuild again.
                if (File.Exists(proxyDll))
                    File.Delete(proxyDll);

                CompileCodes(source, assemblies, proxyDll);
            }

            InitializeMethods(proxyDll);
        }

        private static void InitializeMethods(string dllFile)
        {
            // Any failure while loading the DLL or finding the type is swallowed by the empty
            // catch, and fields not yet assigned keep their null values.
            try
            {
                Assembly asm = Assembly.LoadFrom(dllFile);

                Type subassemblyProxyType = asm.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Muro_Sottoscarpa", true);
                _DrawMethod = subassemblyProxyType.GetMethod("Draw");
                _GetLogicalNamesMethod = subassemblyProxyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = subassemblyProxyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = subassemblyProxyType.GetMethod("GetOutputParameters");

                // This single instance is shared by every Muro_Sottoscarpa object, because the
                // field is static.
                _subassemblyProxy = Activator.CreateInstance(subassemblyProxyType);
            }
            catch (Exception )
            {
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information. With GenerateExecutable false, the
            // compiler writes a DLL rather than an executable.
            var parms = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            parms.GenerateExecutable = false;

            using (var compiler = new Microsoft.CSharp.CSharpCodeProvider())
            {
                var results = compiler.CompileAssemblyFromSource(parms, sourceCodes);
                // All compiler errors are joined into the message, one per line. Thrown from the
                // static constructor, the error reaches callers as a TypeInitializationException.
                if (results.Errors.HasErrors)
                {
                    throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<object>(results.Errors)));
                }
            }
        }

        /// <summary>
        /// Each forwarding method passes no arguments and discards the return value, so the
        /// matching proxy method must take no parameters.
        /// </summary>
        public void Draw()
        {
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetLogicalNames()
        {
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetOutputParameters()
        {
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetInputParameters()
        {
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }

        /// <summary>
        /// This static state is shared by all instances and is assigned only during type
        /// initialization.
        /// </summary>
        private static object _subassemblyProxy;
        private static System.Reflection.MethodInfo _DrawMethod;
        private static System.Reflection.MethodInfo _GetLogicalNamesMethod;
        private static System.Reflection.MethodInfo _GetInputParametersMethod;
        private static System.Reflection.MethodInfo _GetOutputParametersMethod;
    }
}
