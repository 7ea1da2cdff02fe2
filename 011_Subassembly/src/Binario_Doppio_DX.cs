/*
 * Builds a proxy assembly from a text template found beside the host executable, then reaches that
 * proxy's members by reflection. The static constructor runs once and compiles only when the proxy
 * DLL is missing or older than the template. If the DLL exists but the template does not, the
 * existing DLL is loaded as is. InitializeMethods then caches four MethodInfo handles and one
 * proxy instance in static fields. Every public method forwards to the matching proxy method with
 * no arguments, so all instances share one proxy object.
 */
namespace Subassembly {
    using System;
    using System.CodeDom.Compiler;
    using System.IO;
    using System.Reflection;
    using System.Text;
    using System.Windows.Forms;
    using Microsoft.CSharp;
    
    
    internal class Binario_Doppio_DX {
        
        /// <summary>
        /// Shared by every instance and stays null if loading the proxy failed.
        /// </summary>
        private static object _subassemblyProxy;
        
        private static MethodInfo _DrawMethod;
        
        private static MethodInfo _GetLogicalNamesMethod;
        
        private static MethodInfo _GetInputParametersMethod;
        
        private static MethodInfo _GetOutputParametersMethod;
        
        static Binario_Doppio_DX() {
            string assemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string proxyDllPath = Path.Combine(assemblyDirectory, "c815c236bdcc466f8cd03f30fd44e360_Proxy.dll");
            string applicationDirectory = Path.GetDirectoryName(Application.ExecutablePath);
            string templatePath = Path.Combine(applicationDirectory, "ProxyDllTemplate.tpl");
            
            bool needsCompile = false;
            if (!File.Exists(proxyDllPath)) {
                needsCompile = true;
            } else {
                // With no template, a stale DLL cannot be detected, so whatever DLL exists is
                // used.
                if (!File.Exists(templatePath)) {
                    InitializeMethods(proxyDllPath);
                    return;
                }
                DateTime proxyTime = File.GetLastWriteTime(proxyDllPath);
                DateTime templateTime = File.GetLastWriteTime(templatePath);
                // The comparison is strict, so equal timestamps keep the existing DLL.
                if (proxyTime < templateTime) {
                    needsCompile = true;
                }
            }
            
            if (needsCompile) {
                // Replaces the template's three placeholders with this class name, a file name and
                // a version string. If both the DLL and the template are missing, ReadAllText
                // throws here and the type fails to initialize.
                string source = File.ReadAllText(templatePath)
                    .Replace("%SubassemblyClassName_Proxy%", "Binario_Doppio_DX")
                    .Replace("%XamlFileName_Proxy%", "c815c236bdcc466f8cd03f30fd44e360")
                    .Replace("%Version_Proxy%", "13.3.854.0");
                string[] references = new string[] {
                    "System.Windows.Forms.dll",
                    "Microsoft.CSharp.dll",
                    "System.dll"
                };
                // The old DLL is removed before compiling, so a failed compile leaves no DLL
                // behind.
                if (File.Exists(proxyDllPath)) {
                    File.Delete(proxyDllPath);
                }
                CompileCodes(source, references, proxyDllPath);
            }
            
            InitializeMethods(proxyDllPath);
        }
        
        private static void InitializeMethods(string dllFile) {
            // Any failure is swallowed and leaves the fields null, so later calls such as Draw
            // then throw NullReferenceException.
            try {
                Assembly proxyAssembly = Assembly.LoadFrom(dllFile);
                // With throwOnError set to true, a missing type raises an exception that lands in
                // the catch instead of returning null.
                Type proxyType = proxyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Binario_Doppio_DX", true);
                _DrawMethod = proxyType.GetMethod("Draw");
                _GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");
                _subassemblyProxy = Activator.CreateInstance(proxyType);
            } catch (Exception) {
            }
        }
        
        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath) {
            // The third argument asks the compiler to include debug information.
            CompilerParameters parameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            parameters.GenerateExecutable = false;
            using (CSharpCodeProvider provider = new CSharpCodeProvider()) {
                CompilerResults results = provider.CompileAssemblyFromSource(parameters, sourceCodes);
                if (results.Errors.HasErrors) {
                    StringBuilder messages = new StringBuilder();
                    foreach (CompilerError error in results.Errors) {
                        messages.AppendLine(error.ToString());
                    }
                    throw new ApplicationException("Failed to compile assembly from source!" + messages);
                }
            }
        }
        
        /// <summary>
        /// Any value the proxy method returns is discarded.
        /// </summary>
        public void Draw() {
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }
        
        public void GetLogicalNames() {
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }
        
        public void GetOutputParameters() {
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }
        
        public void GetInputParameters() {
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }
        
        /// <summary>
        /// All setup happens once, in the static constructor.
        /// </summary>
        public Binario_Doppio_DX() {
        }
    }
}
