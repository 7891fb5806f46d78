using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Subassembly
{
    /// <summary>
    /// Every instance shares one proxy object and one set of methods, set up once per process by
    /// the static constructor.
    /// </summary>
    internal class Lichtraum_Nebengleis_Gleichstrom_1_5kV
    {
        static Lichtraum_Nebengleis_Gleichstrom_1_5kV()
        {
            //Get the working folder, where the original subassembly files and "ProxyDllTemplate.tpl" locates
            string currentDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

            //Get the Proxy part of the loaded subassembly DLL
            string dllPath = Path.Combine(currentDir, "1f5eae19292a478c9008b4a69a9d3003_Proxy.dll");

            //Get the path of Civil 3D
            string civilPath = Path.GetDirectoryName(Application.ExecutablePath);

            //Get the full path of Proxy DLL template file
            string templateFileName = Path.Combine(civilPath, "ProxyDllTemplate.tpl");

            //Compare whether the Proxy DLL subassembly is out-of-date with the Proxy DLL template file
            bool bFileNeedUpdate = false;
            if (!File.Exists(dllPath))//If Proxy DLL file does not exist
            {
                bFileNeedUpdate = true;
            }
            else//If Proxy DLL file exists
            {
                if(File.Exists(templateFileName))//If the Proxy Dll template file exists
                {
                    var dateProxy = File.GetLastWriteTime(dllPath);//Get the last modify time of Proxy DLL subassembly
                    var dateTemplate = File.GetLastWriteTime(templateFileName);//Get the last modify time of Proxy Dll template file
                    // A proxy written earlier than the template is rebuilt; equal timestamps count
                    // as current.
                    if (dateProxy < dateTemplate)//If the template file is newer than the Proxy DLL subassembly
                        bFileNeedUpdate = true;//Need to update the Proxy Dll subassembly file
                }
                else//If the Proxy DLL template file doesn't exist
                {
                    // With an existing proxy but no template, the existing proxy is loaded as it is.
                }
            }

            //If Proxy DLL subassembly file need to be updated
            if(bFileNeedUpdate)
            {
                //If Use template file to generate and compile Proxy DLL subassembly file
                string codeTemplate = File.ReadAllText(templateFileName);
                // The placeholder strings must match the template text exactly; an unmatched one
                // is left in the source and the compile is likely to fail.
                string sourceCodes = codeTemplate.Replace("%SubassemblyClassName_Proxy%", "Lichtraum_Nebengleis_Gleichstrom_1_5kV");
                sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "1f5eae19292a478c9008b4a69a9d3003");
                sourceCodes = sourceCodes.Replace("%Version_Proxy%", "10.0.1111.0");
                string[] assembliesReferenced = { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                //If the Proxy DLL subassembly file already exists, remove it first
                if (File.Exists(dllPath))
                    File.Delete(dllPath);

                //Compile source codes to Proxy DLL
                CompileCodes(sourceCodes, assembliesReferenced, dllPath);
            }

            //Initialize all needed methods of Proxy DLL downloadable subassembly
            InitializeMethods(dllPath);
        }

        /// \summary
        /// Initialize all methods of downloadable subassembly through Reflection of .Net
        /// \param[in] dllFile The fully expanded path of win32 DLL file of downloaded subassembly
        static private void InitializeMethods(string dllFile)
        {
            // Any failure to load, find the type or create the instance is thrown on, so the type
            // fails to initialise with that cause.
            Assembly proxy = Assembly.LoadFrom(dllFile);
            // The type name must match the namespace and class produced by the template after
            // the %SubassemblyClassName_Proxy% substitution, otherwise GetType throws.
            Type subassemblyType = proxy.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Lichtraum_Nebengleis_Gleichstrom_1_5kV", true/*throwOnError*/);
            _DrawMethod = subassemblyType.GetMethod("Draw");
            _GetLogicalNamesMethod = subassemblyType.GetMethod("GetLogicalNames");
            _GetInputParametersMethod = subassemblyType.GetMethod("GetInputParameters");
            _GetOutputParametersMethod = subassemblyType.GetMethod("GetOutputParameters");
            _subassemblyProxy = Activator.CreateInstance(subassemblyType);
        }

        static private void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            //Set the needed reference assemblies, output DLL file and compiled options
            CompilerParameters cp = new CompilerParameters(assembliesReferenced, outputDLLPath, true/*includeDebugInformation*/);
            cp.GenerateExecutable = false;

            // Compile codes from memory using the CSharp Code Provider
            using (Microsoft.CSharp.CSharpCodeProvider provider = new Microsoft.CSharp.CSharpCodeProvider())
            {
                CompilerResults cr = provider.CompileAssemblyFromSource(cp, sourceCodes);
                if (cr.Errors.HasErrors)
                {
                    // Thrown inside the static constructor, this surfaces to callers as
                    // TypeInitializationException and leaves the class unusable for the rest of
                    // the process.
                    throw new ApplicationException("Failed to compile assembly from source!"+string.Join(Environment.NewLine, System.Linq.Enumerable.Cast<CompilerError>(cr.Errors)));
                }
            }
        }

        /// \summary
        /// The Draw method defined in downloadable XML subassembly
        public void Draw()
        {
            // The target methods are invoked with no arguments and their return values are
            // discarded; a method needing parameters would make Invoke throw.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }
        /// \summary
        /// The GetLogicalNames method defined in downloadable XML subassembly
        public void GetLogicalNames()
        {
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }
        /// \summary
        /// The GetOutputParameters method defined in downloadable XML subassembly
        public void GetOutputParameters()
        {
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }
        /// \summary
        /// The GetInputParameters method defined in downloadable XML subassembly
        public void GetInputParameters()
        {
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }


        static private object _subassemblyProxy;
        static private MethodInfo _DrawMethod;
        static private MethodInfo _GetLogicalNamesMethod;
        static private MethodInfo _GetInputParametersMethod;
        static private MethodInfo _GetOutputParametersMethod;
    }
}
