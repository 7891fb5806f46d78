/*
 * Supplies four operations by forwarding them to a helper library that is built at run time from a
 * template file kept beside the host executable. The static constructor decides whether the
 * library next to this assembly must be rebuilt. If so, it fills in the template and compiles it,
 * then loads the library and resolves the named type and its four methods by reflection. The proxy
 * instance and the method handles are static, so every instance of this class shares them, and all
 * of this completes before any instance method can run.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Subassembly {
    internal class Lichtraum_Hauptgleis_Wechselstrom_15kV {
        static object _subassemblyProxy = null;
        static MethodInfo _DrawMethod = null;
        static MethodInfo _GetLogicalNamesMethod = null;
        static MethodInfo _GetInputParametersMethod = null;
        static MethodInfo _GetOutputParametersMethod = null;

        /// <summary>
        /// The library is rebuilt when it is absent, or when both files exist and the template was
        /// written later. For example, a library written at 09:00 and a template written at 10:00
        /// gives 09:00 &lt; 10:00, so it is rebuilt.
        /// </summary>
        static Lichtraum_Hauptgleis_Wechselstrom_15kV() {
            string currentDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string proxyDLLFile = Path.Combine(currentDir, "e29a466cb84c4136ad10f2e742f7ef61_Proxy.dll");
            string solutionTemplatesDir = Path.GetDirectoryName(Application.ExecutablePath);
            string solutionTemplateFile = Path.Combine(solutionTemplatesDir, "ProxyDllTemplate.tpl");
            bool needRecreateDLL = false;
            if (!File.Exists(proxyDLLFile)) {
                needRecreateDLL = true;
            } else {
                if(File.Exists(solutionTemplateFile)) {
                    DateTime dllDate = File.GetLastWriteTime(proxyDLLFile);
                    DateTime solutionTemplateDate = File.GetLastWriteTime(solutionTemplateFile);
                    if(dllDate < solutionTemplateDate) {
                        needRecreateDLL = true;
                    }
                } else {
                    // A helper library that exists while the template is missing is loaded as it is.
                }
            }
            if(needRecreateDLL) {
                // This is reached without a template only when the library is also absent;
                // ReadAllText then throws and the type cannot initialise.
                string sourcesTemplate = File.ReadAllText(solutionTemplateFile);
                string sources = sourcesTemplate.Replace("%SubassemblyClassName_Proxy%", "Lichtraum_Hauptgleis_Wechselstrom_15kV");
                sources = sources.Replace("%XamlFileName_Proxy%", "e29a466cb84c4136ad10f2e742f7ef61");
                sources = sources.Replace("%Version_Proxy%", "10.0.1111.0");
                string[] assemblies = new string[] {
                    "System.Windows.Forms.dll",
                    "Microsoft.CSharp.dll",
                    "System.dll"
                };
                // Removing the old file first means a failed compile leaves no library, so the
                // next run takes the rebuild path again instead of loading outdated code.
                if(File.Exists(proxyDLLFile)) File.Delete(proxyDLLFile);
                CompileCodes(sources, assemblies, proxyDLLFile);
            }
            InitializeMethods (proxyDLLFile);
        }

        private static void InitializeMethods(string dllFile) {
            // Any failure here is thrown on, so the type fails to initialise with its cause.
            var asm = Assembly.LoadFrom(dllFile);
            // Passing true makes a missing type throw instead of returning null, while a missing
            // method leaves its field null.
            var subassemblyType = asm.GetType ("Autodesk.SubassemblyComposer.CivilRuntime.Lichtraum_Hauptgleis_Wechselstrom_15kV", true);
            _DrawMethod = subassemblyType.GetMethod ("Draw");
            _GetLogicalNamesMethod = subassemblyType.GetMethod ("GetLogicalNames");
            _GetInputParametersMethod = subassemblyType.GetMethod ("GetInputParameters");
            _GetOutputParametersMethod = subassemblyType.GetMethod ("GetOutputParameters");
            _subassemblyProxy = Activator.CreateInstance (subassemblyType);
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath) {
            // The third argument asks for debug information, and the library is written to
            // outputDLLPath so later runs can load it without compiling.
            System.CodeDom.Compiler.CompilerParameters param = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
            param.GenerateExecutable = false;
            using(Microsoft.CSharp.CSharpCodeProvider cscompiler = new Microsoft.CSharp.CSharpCodeProvider()) {
                System.CodeDom.Compiler.CompilerResults compileResults = cscompiler.CompileAssemblyFromSource(param, sourceCodes);
                // All compiler errors are joined, one per line, into the exception message.
                if (compileResults.Errors.HasErrors)
                    throw new ApplicationException("Failed to compile assembly from source!" + string.Join(Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(compileResults.Errors)));
            }
        }

        /// <summary>
        /// Each call invokes a parameterless method on the shared proxy and discards any return
        /// value; exceptions thrown inside it arrive wrapped in TargetInvocationException.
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
    }
}
