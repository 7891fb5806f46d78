/*
 * Builds a proxy assembly from a text template when needed, loads it, and forwards four
 * parameterless calls to it through reflection. The static constructor recompiles the proxy if the
 * DLL is missing or older than the template, replacing three placeholders in the template text
 * first. InitializeMethods then loads the DLL, looks up the proxy type and its four methods, and
 * creates a single proxy object. Every instance of this class shares that object through static
 * fields.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.CSharp;

namespace Subassembly
{
	class Lichtraum_Nebengleis_Gleichstrom_3kV
	{
		static Lichtraum_Nebengleis_Gleichstrom_3kV()
		{
			// The proxy sits beside this assembly, but the template is read from the host
			// executable's directory, and these two directories may differ.
			string assemblyDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
			string proxy_dll_file = Path.Combine(assemblyDir, "ed8cd409b70b4e95a374e05761223d1c_Proxy.dll");
			
			string exeDir = Path.GetDirectoryName(Application.ExecutablePath); 
			string proxyDllTemplateFile = Path.Combine(exeDir, "ProxyDllTemplate.tpl");

			bool shouldCompile = false;
			if (!File.Exists(proxy_dll_file))
			{
				shouldCompile = true;
			}
			else if (File.Exists(proxyDllTemplateFile))
			{
				DateTime proxy_dll_time = File.GetLastWriteTime(proxy_dll_file);
				DateTime source_code_time = File.GetLastWriteTime(proxyDllTemplateFile);
				// The proxy is rebuilt only when it was written strictly earlier than the
				// template, so equal timestamps keep the existing proxy.
				if (proxy_dll_time < source_code_time)
					shouldCompile = true;
			}
			else
			{
				// When a proxy exists but no template does, the existing proxy is loaded as it is.
			}
			
			if (shouldCompile)
			{
				string proxyCompileTemplate = File.ReadAllText(proxyDllTemplateFile);
				// Replace substitutes every occurrence, so the placeholder text must match the
				// template exactly.
				string proxyCompileCodes = proxyCompileTemplate.Replace("%SubassemblyClassName_Proxy%", "Lichtraum_Nebengleis_Gleichstrom_3kV");
				proxyCompileCodes = proxyCompileCodes.Replace("%XamlFileName_Proxy%", "ed8cd409b70b4e95a374e05761223d1c");
				proxyCompileCodes = proxyCompileCodes.Replace("%Version_Proxy%", "10.0.1111.0");

				string[] referenceAssemblies = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };
				
				if (File.Exists(proxy_dll_file))
					File.Delete(proxy_dll_file);
				
				CompileCodes(proxyCompileCodes, referenceAssemblies, proxy_dll_file);
			}
			
			InitializeMethods(proxy_dll_file);
		}

		private static void InitializeMethods(string dllFile)
		{
			Assembly asm = Assembly.LoadFrom(dllFile);
			// Passing true makes GetType throw when the type is absent, so that case fails the
			// type's initialisation too.
			Type proxyType = asm.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Lichtraum_Nebengleis_Gleichstrom_3kV", true);
			_DrawMethod = proxyType.GetMethod("Draw");
			_GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
			_GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
			_GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");
			
			// CreateInstance(Type) needs a public parameterless constructor on the proxy type.
			_subassemblyProxy = Activator.CreateInstance(proxyType);
		}	
		
		private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
		{	
			// Passing true asks for debug information, and GenerateExecutable false makes the
			// output a DLL.
			CompilerParameters compileParameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
			compileParameters.GenerateExecutable = false;	
			
			using (CSharpCodeProvider provider = new CSharpCodeProvider())
			{
				CompilerResults compileResults = provider.CompileAssemblyFromSource(compileParameters, sourceCodes);
				if(compileResults.Errors.HasErrors)
				{
					// Because this throw happens during the static constructor, callers see it
					// wrapped in a TypeInitializationException.
					throw new ApplicationException("Failed to compile assembly from source!" + string.Join(Environment.NewLine, System.Linq.Enumerable.Cast<CompilerError>(compileResults.Errors)));
				}
			}
		}
		
		public void Draw()
		{
			// Passing null arguments requires Draw to take no parameters. Its return value is
			// discarded, and its exceptions arrive wrapped in TargetInvocationException.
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
		/// These null initialisers run before the static constructor body, so they never overwrite
		/// the values it sets.
		/// </summary>
		private static object _subassemblyProxy = null;
		private static MethodInfo _DrawMethod = null;
		private static MethodInfo _GetLogicalNamesMethod = null;
		private static MethodInfo _GetInputParametersMethod = null;
		private static MethodInfo _GetOutputParametersMethod = null;
	}
}
