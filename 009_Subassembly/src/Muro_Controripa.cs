using System;
using System.IO;
using System.Reflection;
using System.CodeDom.Compiler;
using System.Windows.Forms;
using Microsoft.CSharp;

namespace Subassembly
{
    /// <summary>
    /// The proxy class for subassembly Muro_Controripa.
    /// </summary>
    internal class Muro_Controripa
    {
        /// <summary>
        /// Null until InitializeMethods succeeds. The proxy calls below invoke these fields
        /// directly, so a failed load leaves them null for every instance.
        /// </summary>
        private static object _subassemblyProxy = null;
        private static MethodInfo _DrawMethod = null;
        private static MethodInfo _GetLogicalNamesMethod = null;
        private static MethodInfo _GetInputParametersMethod = null;
        private static MethodInfo _GetOutputParametersMethod = null;

        static Muro_Controripa()
        {
            string dir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            // The library sits next to this assembly, while the template is looked up next to the
            // host executable. The two folders can differ.
            string dllFile = Path.Combine(dir, "5506588b3bd44e5b97af6f51d2b98054_Proxy.dll");

            string isvDir = Path.GetDirectoryName(Application.ExecutablePath);
            string isvFile = Path.Combine(isvDir, "ProxyDllTemplate.tpl");

            bool compiled = false;

            // We only need to recompile the proxy DLL when the file doesn`t exist or the ISV template is newer.
            if (!File.Exists(dllFile))
            {
                compiled = true;
            }
            else if ( File.Exists(isvFile) )
            {
                DateTime dllTime = File.GetLastWriteTime(dllFile);
                DateTime isvTime = File.GetLastWriteTime(isvFile);
                // A library with the same or a later write time than the template is reused as it
                // stands.
                if ( dllTime < isvTime )
                    compiled = true;
            }
            else
            {
                // ERROR: isv template file can`t be found
                InitializeMethods(dllFile);
                return;
            }

            if ( compiled )
            {
                // Reached on a missing library even when the template is absent, so this read can
                // throw.
                string tmplText = File.ReadAllText(isvFile);
                string szReplaced1 = tmplText.Replace("%SubassemblyClassName_Proxy%", "Muro_Controripa");
                string szReplaced2 = szReplaced1.Replace("%XamlFileName_Proxy%", "5506588b3bd44e5b97af6f51d2b98054");
                // The library built from the template gets these fixed names and version. Editing
                // them changes what the next rebuild produces, not what is already built.
                string szReplaced3 = szReplaced2.Replace("%Version_Proxy%", "13.5.1125.0");

                string dllPath1 = "System.Windows.Forms.dll";
                string dllPath2 = "Microsoft.CSharp.dll";
                string dllPath3 = "System.dll";
                // Bare file names, which CodeDOM resolves from the framework and search paths
                // rather than from this folder.
                string[] refPath = { dllPath1, dllPath2, dllPath3 };

                // Compile the proxy DLL
                if ( File.Exists(dllFile) )
                    File.Delete(dllFile);
                CompileCodes(szReplaced3, refPath, dllFile);
            }

            // Runs on both paths: the library is loaded whether it was just built or already on
            // disk. If the build threw, the exception escapes the static constructor and this line
            // is never reached.
            InitializeMethods(dllFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly proxyAssembly = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw, which the catch below swallows together
                // with any load or activation failure.
                Type proxyType = proxyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Muro_Controripa", true);
                _DrawMethod = proxyType.GetMethod("Draw");
                _GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");
                // A single shared instance serves every Muro_Controripa object.
                _subassemblyProxy = Activator.CreateInstance(proxyType);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// This method accepts source codes and generates an assembly.
        /// </summary>
        /// <param name="sourceCodes">The source codes.</param>
        /// <param name="assembliesReferenced">The assemblies that are referenced by the source codes.</param>
        /// <param name="outputDLLPath">The output DLL path.</param>
        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument true turns on debug information; the assembly is written
            // to outputDLLPath.
            CompilerParameters compile_params = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compile_params.GenerateExecutable = false;
            using (CSharpCodeProvider compiler = new CSharpCodeProvider())
            {
                CompilerResults result = compiler.CompileAssemblyFromSource(compile_params, new string[] { sourceCodes });
                if ( result.Errors.HasErrors )
                {
                    // Failed to compile the proxy dll
                    throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<object>(result.Errors)));
                }
            }
        }

        /// <summary>
        /// The proxy call.
        /// </summary>
        public void Draw()
        {
            // Passes no arguments, so the loaded Draw must take none. Its return value is
            // discarded.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        /// <summary>
        /// The proxy call.
        /// </summary>
        public void GetLogicalNames()
        {
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }

        /// <summary>
        /// The proxy call.
        /// </summary>
        public void GetOutputParameters()
        {
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }

        /// <summary>
        /// The proxy call.
        /// </summary>
        public void GetInputParameters()
        {
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }

    }
}
