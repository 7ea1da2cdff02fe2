/*
 * Builds or reuses a proxy assembly next to this one, then forwards four parameterless calls to it
 * by reflection. The static constructor recompiles the proxy from a template in the host
 * application's folder when no proxy exists or the template is newer. After compiling, or in any
 * case, it loads the proxy and caches one instance and four method handles in static fields. The
 * public instance methods then call through those cached handles, so every Tipo1_1 object shares
 * the same proxy.
 */
using System;
using System.Reflection;
using System.IO;
using System.Windows.Forms;
using System.CodeDom.Compiler;
using Microsoft.CSharp;

namespace Subassembly
{
	internal class Tipo1_1
	{
		#region Statics
		/// <summary>
		/// Created once by InitializeMethods and shared by all instances; it stays null if loading
		/// fails.
		/// </summary>
		static private object _subassemblyProxy = null;
		static private MethodInfo
			_DrawMethod = null,
			_GetLogicalNamesMethod = null,
			_GetInputParametersMethod = null,
			_GetOutputParametersMethod = null;

		/// <summary>
		/// Runs once per application domain, before the first use of Tipo1_1, so compile and load
		/// happen at most once.
		/// </summary>
		static Tipo1_1()
		{
			String
				ThisAssemblyDirPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location),
				ProxyDllPath = Path.Combine(ThisAssemblyDirPath, "5f6f75c2dc0d4dfa87bf3a32bcff35c4" + "_" + "Proxy.dll");
			String
				CivilAppDir = Path.GetDirectoryName(Application.ExecutablePath),
				TemplateCodeFilePath = Path.Combine(CivilAppDir, "ProxyDllTemplate.tpl");

			Boolean needCompileFlag = false;
			if (!File.Exists(ProxyDllPath))
				needCompileFlag = true;
			else
			{
				// With a proxy already present but no template, the existing proxy is loaded
				// as is.
				if (File.Exists(TemplateCodeFilePath))
				{
					DateTime
						FileTimeProxyDLL = File.GetLastWriteTime(ProxyDllPath),
						FileTimeTemplateFile = File.GetLastWriteTime(TemplateCodeFilePath);
					// Example: a proxy written before the template was last saved is older, so it
					// is rebuilt; equal timestamps keep the existing proxy.
					if (FileTimeProxyDLL < FileTimeTemplateFile)
						needCompileFlag = true;
				}
				else
					needCompileFlag = false; //施工过程中，Drawing工程没有保存，或重启后没有加载上，目录下无tpl文件，此时不能新编译
			}
			if (needCompileFlag)
			{
				String TemplateFileContent = File.ReadAllText(TemplateCodeFilePath);
				// Template placeholders are replaced with this class name, an identifier string
				// and a version string before compiling.
				String proxySourceCodes = TemplateFileContent.Replace("%SubassemblyClassName_Proxy%", "Tipo1_1");
				proxySourceCodes = proxySourceCodes.Replace("%XamlFileName_Proxy%", "5f6f75c2dc0d4dfa87bf3a32bcff35c4");
				proxySourceCodes = proxySourceCodes.Replace("%Version_Proxy%", "13.4.2128.0");
				String
					System_Windows_Forms_File = "System.Windows.Forms.dll",
					Microsoft_CSharp_File = "Microsoft.CSharp.dll",
					System_File = "System.dll";
				String[]
					AssembliesReferencedForCompile = { System_Windows_Forms_File, Microsoft_CSharp_File, System_File };
				// The old proxy is removed first so the compiler writes fresh output to the same
				// path.
				if (File.Exists(ProxyDllPath))
					File.Delete(ProxyDllPath);
				//编译代理在线路
				CompileCodes(proxySourceCodes, AssembliesReferencedForCompile, ProxyDllPath);
			}
			InitializeMethods(ProxyDllPath);
		}
		static private void InitializeMethods(String dllFile)
		{
			try
			{
				Assembly ass = Assembly.LoadFrom(dllFile);
				// With throwOnError true, a missing type throws into the catch below, leaving all
				// cached fields null.
				Type type = ass.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Tipo1_1", true);
				_DrawMethod = type.GetMethod("Draw");
				_GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
				_GetInputParametersMethod = type.GetMethod("GetInputParameters");
				_GetOutputParametersMethod = type.GetMethod("GetOutputParameters");
				_subassemblyProxy = Activator.CreateInstance(type);
			}
			catch (System.Exception)
			{
			}
		}
		
		static private void CompileCodes(String sourceCodes, String[] assembliesReferenced, String outputDLLPath)
		{
			// The third argument asks the compiler to include debug information.
			CompilerParameters Paras = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
			Paras.GenerateExecutable = false;

			using (CSharpCodeProvider provider = new CSharpCodeProvider())
			{
				CompilerResults result = provider.CompileAssemblyFromSource(Paras, sourceCodes);
				// Only errors throw, not warnings; every compiler message is joined one per line
				// into the exception text.
				if(result.Errors.HasErrors)
					throw new System.ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<object>(result.Errors)));
			}
		}
		#endregion
		#region InterfaceMethods
		public void Draw()
		{
			// Invoked with no arguments; any return value from the proxy is discarded, as in the
			// three methods below.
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
		#endregion
	}
}
