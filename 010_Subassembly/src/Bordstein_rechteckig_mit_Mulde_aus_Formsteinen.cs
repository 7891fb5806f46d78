/*
 * Loads a separate runtime library by reflection and forwards the four subassembly entry points to
 * a proxy object created from it. The static constructor runs once and sets a shared status that
 * every public method checks, along with the cached method handles and the proxy instance. The
 * runtime library is looked for in the host executable's folder, and the XAML file is looked for
 * in this assembly's folder. When the status is not Available, each call looks up the active
 * document's corridor state by reflection and records a severe error instead of drawing.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Subassembly
{
    public class Bordstein_rechteckig_mit_Mulde_aus_Formsteinen
    {
        /// <summary>
        /// Stays null unless the static constructor reaches the Available branch, so it is only
        /// used behind that status check.
        /// </summary>
        private static Object _subassemblyProxy = null;
        private static MethodInfo _DrawMethod = null;
        private static MethodInfo _GetLogicalNamesMethod = null;
        private static MethodInfo _GetInputParametersMethod = null;
        private static MethodInfo _GetOutputParametersMethod = null;
        /// <summary>
        /// Starts as NotFound, and the static constructor overwrites it with one of the three
        /// outcomes before any member runs.
        /// </summary>
        private static SACRuntimeFilesStatus _SACRuntimeFilesStatus = SACRuntimeFilesStatus.NotFound;
        /// <summary>
        /// Filled in again on every ReportError call and kept only until the next one.
        /// </summary>
        private static Object _corridorState = null;
        private static MethodInfo _recordErrorMethod = null;
        /// <summary>
        /// Read from the host's enum fields at error time and passed as plain ints to RecordError.
        /// </summary>
        private static int _corridorError_None;
        private static int _corridorErrorLevel_Severe;

        /// <summary>
        /// Runs once per application domain, and chooses NotFound when the runtime file is missing,
        /// OutDated when it is older, and Available otherwise.
        /// </summary>
        static Bordstein_rechteckig_mit_Mulde_aus_Formsteinen()
        {
            string executablePath = Path.GetDirectoryName(Application.ExecutablePath);
            string sacRuntimePath = Path.Combine(executablePath, "Subassembly.CivilRuntime.dll");
            if (File.Exists(sacRuntimePath))
            {
                Assembly sacRuntime = Assembly.LoadFrom(sacRuntimePath);
                // The runtime's version must be at least this assembly's version. For example, a
                // runtime at 2.0 with this assembly at 2.1 gives OutDated, and a runtime at 2.1 or
                // higher goes on.
                if (sacRuntime.GetName().Version >= Assembly.GetExecutingAssembly().GetName().Version)
                {
                    // The true argument makes a missing type throw, and an exception in a static
                    // constructor surfaces as a TypeInitializationException on first use of the
                    // class.
                    Type proxyType = sacRuntime.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SubassemblyProxy", true);
                    _DrawMethod = proxyType.GetMethod("Draw");
                    _GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
                    _GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
                    _GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");
                    string xamlFile = GetXamlFile();
                    // The XAML path is the proxy constructor's only argument.
                    _subassemblyProxy = Activator.CreateInstance(proxyType, xamlFile);
                    _SACRuntimeFilesStatus = SACRuntimeFilesStatus.Available;
                }
                else
                {
                    _SACRuntimeFilesStatus = SACRuntimeFilesStatus.OutDated;
                }
            }
            else
            {
                _SACRuntimeFilesStatus = SACRuntimeFilesStatus.NotFound;
            }
        }

        /// <summary>
        /// Builds the path from this assembly's location, not from the executable folder used for
        /// the runtime DLL.
        /// </summary>
        private static string GetXamlFile()
        {
            string assemblyPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string xamlFile = Path.Combine(assemblyPath, "878162f880e048569841fbc44cf491e4.xaml");
            return xamlFile;
        }

        private static void ReportError()
        {
            // The corridor state is looked up on every error, so errors go to the active document.
            InitializeCorridorState();
            // An Available status records nothing here. Only the two failure states produce a
            // message.
            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.NotFound)
            {
                string error = "Bordstein_rechteckig_mit_Mulde_aus_Formsteinen was created with Subassembly Composer, please visit Autodesk website (http://usa.autodesk.com/adsk/servlet/ps/dl/index?siteID=123112&id=2334440&linkID=9240698) to download the enabler extension.";
                // Arguments are passed in this order: error code None, level Severe, the message,
                // the subassembly name, and true.
                _recordErrorMethod.Invoke(_corridorState, new object[]{_corridorError_None, _corridorErrorLevel_Severe, error, "Bordstein_rechteckig_mit_Mulde_aus_Formsteinen", true});
            }
            else if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.OutDated)
            {
                string error = "Bordstein_rechteckig_mit_Mulde_aus_Formsteinen was created with newer Subassembly Composer, please visit Autodesk website (http://usa.autodesk.com/adsk/servlet/ps/dl/index?siteID=123112&id=2334440&linkID=9240698) to download the latest enabler extension.";
                _recordErrorMethod.Invoke(_corridorState, new object[] { _corridorError_None, _corridorErrorLevel_Severe, error, "Bordstein_rechteckig_mit_Mulde_aus_Formsteinen", true });
            }
        }

        /// <summary>
        /// Needs AeccDbMgd.dll beside the host executable. It reads the static ActiveDocument, that
        /// document's CorridorState, the RecordError method, and the None and Severe enum values. A
        /// missing DLL throws FileNotFoundException out through ReportError to the caller.
        /// </summary>
        private static void InitializeCorridorState()
        {
            string executablePath = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string civilAssemblyPath = Path.Combine(executablePath, "AeccDbMgd.dll");
            if (File.Exists(civilAssemblyPath))
            {
                Assembly civilAssembly = Assembly.LoadFrom(civilAssemblyPath);
                Type civilAppType = civilAssembly.GetType("Autodesk.Civil.ApplicationServices.CivilApplication");
                Object activeDocument = civilAppType.InvokeMember("ActiveDocument", BindingFlags.Static|BindingFlags.Public|BindingFlags.DeclaredOnly|BindingFlags.GetProperty, null, null, null);
                _corridorState = activeDocument.GetType().InvokeMember("CorridorState", BindingFlags.Public|BindingFlags.Instance|BindingFlags.DeclaredOnly|BindingFlags.GetProperty, null, activeDocument, null);
                _recordErrorMethod = _corridorState.GetType().GetMethod("RecordError");
                Type corridorErrorType = civilAssembly.GetType("Autodesk.Civil.Runtime.CorridorError");
                FieldInfo corridorError_NoneField = corridorErrorType.GetField("None");
                // The argument is ignored when reading a static field.
                _corridorError_None = (int)corridorError_NoneField.GetValue(corridorErrorType);
                Type corridorErrorLevelType = civilAssembly.GetType("Autodesk.Civil.Runtime.CorridorErrorLevel");
                FieldInfo corridorErrorLevel_SevereField = corridorErrorLevelType.GetField("Severe");
                _corridorErrorLevel_Severe = (int)corridorErrorLevel_SevereField.GetValue(corridorErrorLevelType);
            }
            else
                throw new FileNotFoundException("AeccDbMgd.dll is not found.");
        }

        /// <summary>
        /// The four public methods follow the same pattern: they call the proxy with no arguments
        /// when Available and discard any result, and otherwise they report an error.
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
    }

    /// <summary>
    /// Holds the outcomes of the static constructor's runtime check, where only Available lets
    /// calls reach the proxy.
    /// </summary>
    enum SACRuntimeFilesStatus
    {
        Available,
        NotFound,
        OutDated
    }
}
