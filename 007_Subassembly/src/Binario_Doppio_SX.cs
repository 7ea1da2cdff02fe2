/*
 * Builds and loads a proxy assembly from a template source file, then forwards four parameterless
 * calls to an instance of a type inside it. The static constructor runs once, before the class is
 * first used. It compares the last write times of the proxy DLL and the template to decide whether
 * to compile, and fills placeholders in the template text. It compiles that text to a DLL next to
 * this assembly, then binds the four methods by reflection. Each public method uses the shared
 * static proxy object and method handles.
 */
namespace Subassembly
{  
    using System;
    using System.IO;
    using System.Reflection;
    using System.Windows.Forms;
    using Microsoft.CSharp;
    using System.CodeDom.Compiler;

    class Binario_Doppio_SX
    {
        /// <summary>
        /// Shared by every instance of this class; set only by InitializeMethods.
        /// </summary>
        static object _subassemblyProxy;
        static MethodInfo _DrawMethod;
        static MethodInfo _GetLogicalNamesMethod;
        static MethodInfo _GetInputParametersMethod;
        static MethodInfo _GetOutputParametersMethod;

        static Binario_Doppio_SX()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;
            
            // The proxy DLL sits next to this assembly, while the template is looked up next to
            // the host executable, so the two folders may differ.
            string currentAssemblyFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string proxyDllFileName = "3c39d1ebd0a6435a971ac701bac4450e_Proxy.dll";
            string proxyDllFile = Path.Combine(currentAssemblyFolder, proxyDllFileName);

            //Compile codes when template code is updated or proxy DLL doesn't exist.
            string appFolder = Path.GetDirectoryName(Application.ExecutablePath);
            string templateFileName = "ProxyDllTemplate.tpl";
            string templateSourceCodeFile = Path.Combine(appFolder, templateFileName);       

            bool needCompile = false;

            if(!File.Exists(proxyDllFile))
            {
                needCompile = true;
            }
            else
            {
                if(File.Exists(templateSourceCodeFile))
                {
                    DateTime proxyAssemblyTime = File.GetLastWriteTime(proxyDllFile);
                    DateTime templateSourceCodeTime = File.GetLastWriteTime(templateSourceCodeFile);
                    // Example: a DLL written at 10:00 with a template saved at 10:05 is older, so
                    // it is rebuilt; equal times keep the existing DLL.
                    if(proxyAssemblyTime < templateSourceCodeTime)
                        needCompile = true;
                }
                else
                {
                    // The DLL exists but its template is gone, so the existing DLL is loaded
                    // as it is.
                    needCompile = false;
                }
            }

            if(needCompile)
            {
                string proxyCodes = File.ReadAllText(templateSourceCodeFile);

                string subassemblyClassName  = "Binario_Doppio_SX"; 
                string xamlSubassemblyFileName = "3c39d1ebd0a6435a971ac701bac4450e";
                string subassemblyVersion = "13.3.854.0";

                // Replace swaps every occurrence of each placeholder, so the generated type takes
                // this class's name.
                proxyCodes = proxyCodes.Replace("%SubassemblyClassName_Proxy%", subassemblyClassName);  
                proxyCodes = proxyCodes.Replace("%XamlFileName_Proxy%",xamlSubassemblyFileName);
                proxyCodes = proxyCodes.Replace("%Version_Proxy%",subassemblyVersion);

                string assemblyPathSystemWindowsForm = "System.Windows.Forms.dll";
                string assemblyPathSystemDllCSharp = "Microsoft.CSharp.dll";
                string assemblyPathSystem = "System.dll";
                string[] libNames = { assemblyPathSystemWindowsForm, assemblyPathSystemDllCSharp, assemblyPathSystem};
                
                // The outdated DLL is deleted before the compiler writes the new one to the same
                // path.
                if(File.Exists(proxyDllFile))
                {
                    File.Delete(proxyDllFile);
                }
                
                CompileCodes(proxyCodes, libNames, proxyDllFile);
            }
            
            // Runs whether or not a compile happened, loading whichever DLL is now at the path.
            InitializeMethods(proxyDllFile);
        }

        static void InitializeMethods(string dllFile)
        {            
            try
            {
                Assembly asm = System.Reflection.Assembly.LoadFrom(dllFile);
                // The true argument makes a missing type throw, and the catch below then leaves
                // the remaining fields at the null values set by the static constructor.
                System.Type subassemblyType = asm.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Binario_Doppio_SX", true);
                _DrawMethod = subassemblyType.GetMethod("Draw");
                _GetLogicalNamesMethod = subassemblyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = subassemblyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = subassemblyType.GetMethod("GetOutputParameters");
                // The instance is created only after all four lookups, using the type's public
                // parameterless constructor.
                _subassemblyProxy = Activator.CreateInstance(subassemblyType);
            }
            catch(Exception)
            {
                    
            }
            return;
        }

        /// <summary>
        /// Compiles the source into a library at outputDLLPath against only the listed references;
        /// on any error it throws, with every compiler error message joined one per line.
        /// </summary>
        static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument turns on debug information; the assembly is written to
            // outputDLLPath.
            CompilerParameters compileParams = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compileParams.GenerateExecutable = false;
            
            using (CSharpCodeProvider cSharpProvider = new CSharpCodeProvider())
            {            
                CompilerResults compileResult = cSharpProvider.CompileAssemblyFromSource(compileParams, sourceCodes);
                if (compileResult.Errors.HasErrors)
                {
                    throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<object>(compileResult.Errors)));
                }
            }
        }

        public void Draw()
        {	
            // Calls the bound method on the shared proxy with no arguments; any return value is
            // discarded, as in the three methods below.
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
    }
}
