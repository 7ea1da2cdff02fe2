/*
 * Makes sure a compiled proxy assembly sits beside this assembly, then loads it and caches one
 * instance of its proxy type together with four method handles. The proxy is rebuilt from a text
 * template in the host executable's folder when the dll is absent or older than that template. To
 * rebuild, the template's placeholders are replaced, the old dll is deleted and the source is
 * compiled with CodeDom. Every instance of this class forwards its calls to the same static proxy
 * object.
 */
namespace Subassembly
{
    internal class Scarpata_con_Vegetale
    {
        static Scarpata_con_Vegetale()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            //Compare the template file and compiled Proxy dll file
            string currentDir = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            // The dll is looked for beside the executing assembly, while the template is looked
            // for beside the host executable, and these can be different folders.
            string dllFile = System.IO.Path.Combine(currentDir, "2aa0132c75704ce6a6118bcb3eebf412_Proxy.dll");

            string currentAssemblyDir = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string proxyTemplateFile = System.IO.Path.Combine(currentAssemblyDir, "ProxyDllTemplate.tpl");

            bool bCompile = false;
            if(!System.IO.File.Exists(dllFile))
                bCompile = true;
            else if(System.IO.File.Exists(proxyTemplateFile))
            {
                System.DateTime dllTime = System.IO.File.GetLastWriteTime(dllFile);
                System.DateTime tplTime = System.IO.File.GetLastWriteTime(proxyTemplateFile);

                // A template written later than the dll forces a rebuild, while equal write times
                // keep the existing dll.
                if(dllTime < tplTime)
                    bCompile = true;
            }
            else //if ProxyTemplateFile is absent, go without regeneration
                bCompile = false;

            if(bCompile)
            {
                //Read the code from the template file, and replace class name and version number
                string sourceCodes = System.IO.File.ReadAllText(proxyTemplateFile);
                // Each placeholder must match the template text exactly, because any placeholder
                // left unmatched stays in the source that is compiled.
                sourceCodes = sourceCodes.Replace("%SubassemblyClassName_Proxy%", "Scarpata_con_Vegetale");
                sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "2aa0132c75704ce6a6118bcb3eebf412");
                sourceCodes = sourceCodes.Replace("%Version_Proxy%", "13.5.131.0");

                //Remove old dll file if exists
                if(System.IO.File.Exists(dllFile))
                    System.IO.File.Delete(dllFile);

                //parameter references
                string winFormsDllPath = "System.Windows.Forms.dll";
                string csharpDllPath = "Microsoft.CSharp.dll";
                string systemDll = "System.dll";
                // Only these three assemblies are referenced, so template code that needs any
                // other assembly will not compile.
                string[] assembliesReferenced = new string[] {winFormsDllPath, csharpDllPath, systemDll};

                //Compile the generated proxy codes to a dll file
                CompileCodes(sourceCodes, assembliesReferenced, dllFile);
            }

            // Runs when compilation was skipped too, so a stale dll from earlier is still loaded
            // when the template is missing.
            InitializeMethods(dllFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            // Any exception below is caught and dropped, so the fields assigned before the failing
            // step keep their values and the later ones stay null.
            try
            {
                //Load the compiled proxy dll file
                System.Reflection.Assembly assembly = System.Reflection.Assembly.LoadFrom(dllFile);
                // Passing true makes GetType throw when the type is absent, instead of returning
                // null.
                System.Type type = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Scarpata_con_Vegetale", true); //throw on error

                // Each lookup is by name alone, so a method that has overloads in the proxy type
                // would make GetMethod throw.
                _DrawMethod = type.GetMethod("Draw");
                _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = type.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");

                _subassemblyProxy = System.Activator.CreateInstance(type);
            }
            catch(System.Exception)
            {
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            //Setup compile parameters
            System.CodeDom.Compiler.CompilerParameters compilerParams = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compilerParams.GenerateExecutable = false; //dll

            using(Microsoft.CSharp.CSharpCodeProvider codeProvider = new Microsoft.CSharp.CSharpCodeProvider())
            {
                System.CodeDom.Compiler.CompilerResults results = codeProvider.CompileAssemblyFromSource(compilerParams, sourceCodes);
                // The text of every compiler error is joined with newlines into the message, and
                // the exception leaves the static constructor as a TypeInitializationException.
                if(results.Errors.HasErrors)
                    throw new System.ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<object>(results.Errors)));
            }
        }

        public void Draw()
        {
            // Null arguments suit the parameterless proxy methods, and the target is the single
            // static proxy object shared by all instances.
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

        private static object _subassemblyProxy;
        private static System.Reflection.MethodInfo _DrawMethod;
        private static System.Reflection.MethodInfo _GetLogicalNamesMethod;
        private static System.Reflection.MethodInfo _GetInputParametersMethod;
        private static System.Reflection.MethodInfo _GetOutputParametersMethod;
    }
}
