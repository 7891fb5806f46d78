/*
 * Forwards four subassembly entry points, by reflection, to a proxy object from a runtime assembly
 * found beside the host executable, and records a severe corridor error when that runtime is
 * missing or older than this assembly. The static constructor runs once before any instance call.
 * It checks the runtime's presence and version, caches the four methods and builds the proxy from
 * an XAML file next to this assembly. Each public method reads the shared status. When it is
 * Available the method invokes the cached method on the shared proxy; otherwise ReportError loads
 * the host's corridor API and records a message.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Subassembly
{
    public class GermanSA_Fahrbahn_innerorts
    {
        /// <summary>
        /// Runs once per AppDomain before first use, so the status it sets stays fixed for the
        /// AppDomain's life even if the runtime is installed later.
        /// </summary>
        static GermanSA_Fahrbahn_innerorts()
        {
            _SACRuntimeFilesStatus = SACRuntimeFilesStatus.NotFound;

            // The runtime is looked for in the host executable's folder, while GetXamlFile uses
            // this assembly's own folder.
            var binariesDir = Path.GetDirectoryName(Application.ExecutablePath);
            var sacFile = Path.Combine(binariesDir, "Subassembly.CivilRuntime.dll");
            if (File.Exists(sacFile))
            {
                var assembly = Assembly.LoadFrom(sacFile);
                // A runtime version below this assembly's, e.g. 1.0 against 1.1, returns before
                // any method is resolved, leaving the cached MethodInfo fields and the proxy null;
                // an equal or higher version passes.
                if (assembly.GetName().Version < Assembly.GetExecutingAssembly().GetName().Version)
                {
                    _SACRuntimeFilesStatus = SACRuntimeFilesStatus.OutDated;
                    return;
                }

                // With throwOnError set, a missing type throws out of the static constructor,
                // which then surfaces as a TypeInitializationException on every later use of the
                // class.
                var sacType = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SubassemblyProxy", true);

                _DrawMethod = sacType.GetMethod("Draw");
                _GetLogicalNamesMethod = sacType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = sacType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = sacType.GetMethod("GetOutputParameters");

                var xamlFile = GetXamlFile();
                // The XAML path is the proxy's only constructor argument, and the status becomes
                // Available only after all lookups and this construction have finished.
                _subassemblyProxy = Activator.CreateInstance(sacType, new object[] { xamlFile });
                _SACRuntimeFilesStatus = SACRuntimeFilesStatus.Available;
            }
            else
            {
                _SACRuntimeFilesStatus = SACRuntimeFilesStatus.NotFound;
            }
        }

        private static string GetXamlFile()
        {
            var binariesDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            var xamlFile = Path.Combine(binariesDir, "9e67094832ed404fbc4cdabb124741e1.xaml");
            return xamlFile;
        }


        /// <summary>
        /// Callers reach this only when the status is not Available, and each of the other two
        /// states records a severe error with the subassembly name as its source.
        /// </summary>
        private static void ReportError()
        {
            // The corridor state is looked up lazily on every error, so errors go to the active
            // document.
            InitializeCorridorState();

            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.NotFound)
            {
                var messageText = string.Format("{0} was created with Subassembly Composer, " +
                    "please visit Autodesk website (http://usa.autodesk.com/adsk/servlet/ps/dl/index?siteID=123112&id=2334440&linkID=9240698) " +
                    "to download the enabler extension.", "GermanSA_Fahrbahn_innerorts");

                // Arguments follow RecordError's parameter order: error code None, level Severe,
                // the message, the source name and a trailing true flag.
                _recordErrorMethod.Invoke(_corridorState, new object[] 
                {
                    _corridorError_None, 
                    _corridorErrorLevel_Severe, 
                    messageText, "GermanSA_Fahrbahn_innerorts", true 
                });
            }
            else if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.OutDated)
            {
                var messageText = string.Format("{0} was created with newer Subassembly Composer, " +
                    "please visit Autodesk website (http://usa.autodesk.com/adsk/servlet/ps/dl/index?siteID=123112&id=2334440&linkID=9240698) " +
                    "to download the latest enabler extension.", "GermanSA_Fahrbahn_innerorts");

                _recordErrorMethod.Invoke(_corridorState, new object[] 
                {
                    _corridorError_None, 
                    _corridorErrorLevel_Severe, 
                    messageText, "GermanSA_Fahrbahn_innerorts", true 
                });
            }
        }

        /// <summary>
        /// Sets all four corridor fields that ReportError invokes with. A missing AeccDbMgd.dll
        /// throws FileNotFoundException, which propagates through ReportError into the public
        /// method that called it.
        /// </summary>
        private static void InitializeCorridorState()
        {
            var binariesDir = Path.GetDirectoryName(Application.ExecutablePath);
            var civil3dPath = Path.Combine(binariesDir, "AeccDbMgd.dll");
            if (File.Exists(civil3dPath))
            {
                var civil3dAssembly = Assembly.LoadFrom(civil3dPath);
                Type civilApplicationType = civil3dAssembly.GetType("Autodesk.Civil.ApplicationServices.CivilApplication");
                // ActiveDocument is read at each failure, so errors are recorded against the
                // document that is active then.
                var activeDocument = civilApplicationType.InvokeMember("ActiveDocument", BindingFlags.DeclaredOnly | BindingFlags.Public | BindingFlags.Static | BindingFlags.GetProperty, null, null, null);
                _corridorState = activeDocument.GetType().InvokeMember("CorridorState", BindingFlags.DeclaredOnly | BindingFlags.Public | BindingFlags.Instance | BindingFlags.GetProperty, null, activeDocument, null);
                _recordErrorMethod = _corridorState.GetType().GetMethod("RecordError");

                // Enum members are read by name from the loaded host assembly and cast to int, so
                // the values come from the host rather than from constants compiled here.
                var corridorErrorType = civil3dAssembly.GetType("Autodesk.Civil.Runtime.CorridorError");
                var fieldInfo = corridorErrorType.GetField("None");
                _corridorError_None = (int)fieldInfo.GetValue(corridorErrorType);

                var corridorErrorLevelType = civil3dAssembly.GetType("Autodesk.Civil.Runtime.CorridorErrorLevel");
                fieldInfo = corridorErrorLevelType.GetField("Severe");
                _corridorErrorLevel_Severe = (int)fieldInfo.GetValue(corridorErrorLevelType);

            }
            else
            {
                throw new FileNotFoundException("AeccDbMgd.dll is not found.");
            }
        }

        /// <summary>
        /// All four public methods share this shape: the cached method is invoked with no arguments
        /// on the shared proxy, and any return value is discarded.
        /// </summary>
        public void GetLogicalNames()
        {
            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
            {
                _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
            }
            else
            {
                ReportError();
            }
        }

        public void GetInputParameters()
        {
            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
            {
                _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
            }
            else
            {
                ReportError();
            }
        }

        public void GetOutputParameters()
        {
            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
            {
                _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
            }
            else
            {
                ReportError();
            }
        }

        public void Draw()
        {
            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
            {
                _DrawMethod.Invoke(_subassemblyProxy, null);
            }
            else
            {
                ReportError();
            }
        }

        /// <summary>
        /// All state is static and shared by every instance. The static constructor sets the proxy,
        /// method and status fields once, while the corridor fields are refreshed on each
        /// ReportError call.
        /// </summary>
        private static object _subassemblyProxy;
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;
        private static SACRuntimeFilesStatus _SACRuntimeFilesStatus;
        private static object _corridorState;
        private static MethodInfo _recordErrorMethod;
        private static int _corridorError_None;
        private static int _corridorErrorLevel_Severe;
    }

    /// <summary>
    /// Only Available lets calls reach the proxy; the other two values choose the message text in
    /// ReportError.
    /// </summary>
    internal enum SACRuntimeFilesStatus
    {
        // Runtime files are available
        Available,

        // Runtime files are not found
        NotFound,

        // Runtime files are out-dated
        OutDated
    }
}
