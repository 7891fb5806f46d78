/*
 * Builds, loads and forwards to a generated proxy assembly. The static constructor compiles the
 * proxy from a template beside the host executable when the DLL beside this assembly is missing or
 * older than the template. It then loads the proxy by reflection and caches one proxy instance and
 * four method handles in static fields. The instance methods only forward to these, so every
 * instance shares the same proxy object.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Subassembly
{
	class Lichtraum_Hauptgleis_Wechselstrom_25kV
	{
		/// <summary>
		/// Created once in InitializeMethods and used as the target of every forwarded call.
		/// </summary>
		private static object _subassemblyProxy =null;
		private static MethodInfo _DrawMethod = null;
		private static MethodInfo _GetLogicalNamesMethod = null;
		private static MethodInfo _GetInputParametersMethod = null;
		private static MethodInfo _GetOutputParametersMethod = null;

		/// <summary>
		/// static constructor of this subassembly
		/// </summary>
		static Lichtraum_Hauptgleis_Wechselstrom_25kV()
		{
			// The proxy DLL lives next to this assembly, while the template is read from the host
			// application's folder.
			string executeDirPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
			string dllFileName = Path.Combine(executeDirPath, "3f3417c33ae4410388eb93f501b0733c_Proxy.dll");
			string ACDExeFilePath = Path.GetDirectoryName(Application.ExecutablePath);
			string proxyDllTplFile = Path.Combine(ACDExeFilePath, "ProxyDllTemplate.tpl");

			//if dll does not exitst, or it is out of date, create the dll
			bool bCreateDllFile = false;
			if (File.Exists(dllFileName) == false)
			{
				bCreateDllFile = true;
			}
			else if (File.Exists(proxyDllTplFile) == true)
			{
				DateTime dllTimeStamp = File.GetLastWriteTime(dllFileName);
				DateTime tplTimeStamp = File.GetLastWriteTime(proxyDllTplFile);
				// A DLL written after the template is kept; if the template was edited later than
				// the DLL was written, the DLL is rebuilt.
				if(dllTimeStamp < tplTimeStamp)
					bCreateDllFile = true;
			}
			else
			{
				//if it is an editor-less subassembly, or the tpl file is missing, load the existing dll
			}

			//create proxy dll
			if(bCreateDllFile == true)
			{
				//read tpl file
				string tplCodes = File.ReadAllText(proxyDllTplFile);
				string sourceCodes = tplCodes.Replace("%SubassemblyClassName_Proxy%", "Lichtraum_Hauptgleis_Wechselstrom_25kV");
				sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "3f3417c33ae4410388eb93f501b0733c");
				sourceCodes = sourceCodes.Replace("%Version_Proxy%", "10.0.1111.0");

				//Compile Code
				string[] assembliesReferenced = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

				// Removes the stale DLL before compiling, so the output path holds only the new
				// build.
				if(File.Exists(dllFileName) == true)
					File.Delete(dllFileName);
				CompileCodes(sourceCodes, assembliesReferenced, dllFileName);				
			}

			//initialize methods
			InitializeMethods(dllFileName);
		}

		private static void InitializeMethods(string dllFile)
		{
			// Runs after any rebuild, so it loads the freshly compiled file.
			Assembly dll = Assembly.LoadFrom(dllFile);
			// throwOnError is true, so a missing type throws instead of returning null.
			Type subassemblyProxyType = dll.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Lichtraum_Hauptgleis_Wechselstrom_25kV", true);
			_DrawMethod = subassemblyProxyType.GetMethod("Draw");
			_GetLogicalNamesMethod = subassemblyProxyType.GetMethod("GetLogicalNames");
			_GetInputParametersMethod = subassemblyProxyType.GetMethod("GetInputParameters");
			_GetOutputParametersMethod = subassemblyProxyType.GetMethod("GetOutputParameters");

			_subassemblyProxy = Activator.CreateInstance(subassemblyProxyType);
		}
        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The true argument asks the compiler to include debug information; GenerateExecutable
            // false makes the output a library.
            System.CodeDom.Compiler.CompilerParameters compilerParameters = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compilerParameters.GenerateExecutable = false;
			using (Microsoft.CSharp.CSharpCodeProvider cp = new Microsoft.CSharp.CSharpCodeProvider())
			{
				System.CodeDom.Compiler.CompilerResults compilerResult = cp.CompileAssemblyFromSource(compilerParameters, sourceCodes);
				if (compilerResult.Errors.HasErrors)
				{
					// The message joins the text of every compiler error, one per line.
					throw new System.ApplicationException("Failed to compile assembly from source!"+ string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(compilerResult.Errors)));
				}
			}
        }

		public void Draw()
		{
			// Passing null as the arguments means the proxy method must take no parameters; any
			// return value is discarded.
			_DrawMethod.Invoke(_subassemblyProxy,null);
		}

		public void GetLogicalNames()
		{
			_GetLogicalNamesMethod.Invoke(_subassemblyProxy,null);
		}

		public void GetOutputParameters()
		{
			_GetOutputParametersMethod.Invoke(_subassemblyProxy,null);
		}

		public void GetInputParameters()
		{
			_GetInputParametersMethod.Invoke(_subassemblyProxy,null);
		}
	}
}
