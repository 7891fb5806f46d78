/*
 * Forwards a host's calls to a proxy type that is loaded by reflection from a runtime DLL beside
 * the host executable. The static constructor runs once per loaded type. It checks that the
 * runtime file exists and that its version is at least this assembly's own. It then caches four
 * method handles, builds one proxy from a XAML path and records the outcome in a shared status.
 * Each public method forwards to the proxy when that status is Available, and otherwise calls
 * ReportError, which binds to the host's corridor state and records a severe error naming this
 * subassembly.
 */
using System;
using System.Reflection;
using System.Windows.Forms;
using System.IO;
namespace Subassembly
{
    /// <summary>
    /// Instances of this class are an interface to C# development
    /// </summary>
    public class Bordstein_mit_Fase_und_Betonmulde
    {
        /// <summary>
        /// Every instance of the class shares this one proxy. It is created once, with the XAML
        /// path as its only constructor argument, and stays null unless the status becomes
        /// Available.
        /// </summary>
        static private object _subassemblyProxy;
        static private MethodInfo _DrawMethod;
        static private MethodInfo _GetLogicalNamesMethod;
        static private MethodInfo _GetInputParametersMethod;
        static private MethodInfo _GetOutputParametersMethod;

        /// <summary>
        /// Only the static constructor writes this field, so every public method sees one fixed
        /// outcome for as long as the type is loaded.
        /// </summary>
        static private SACRuntimeFilesStatus _SACRuntimeFilesStatus = SACRuntimeFilesStatus.NotFound;

        /// <summary>
        /// InitializeCorridorState refills this on each ReportError call, and it stays null while
        /// the runtime is Available.
        /// </summary>
        static private Object _corridorState;
        static private MethodInfo _recordErrorMethod;
        static private int _corridorError_None;
        static private int _corridorErrorLevel_Severe;

        /// <summary>
        /// Initializes the dynamic linkage with a private reference of a proxy runtime composed dll in SAC.
        /// </summary>
        static Bordstein_mit_Fase_und_Betonmulde()
        {
            string subassemblyRuntimeDll = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Subassembly.CivilRuntime.dll");
            if (File.Exists(subassemblyRuntimeDll))
            {
                Assembly subassemblyRuntimeAssembly = Assembly.LoadFrom(subassemblyRuntimeDll);
                if (subassemblyRuntimeAssembly.GetName().Version >= Assembly.GetExecutingAssembly().GetName().Version)
                {
                    // Because true is passed, GetType throws when the type is missing, which makes
                    // the static constructor fail, and any later use of the class raises
                    // TypeInitializationException instead of reporting an error.
                    Type subassemblyRuntimeType = subassemblyRuntimeAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SubassemblyProxy", true);
                    _DrawMethod = subassemblyRuntimeType.GetMethod("Draw");
                    _GetLogicalNamesMethod = subassemblyRuntimeType.GetMethod("GetLogicalNames");
                    _GetInputParametersMethod = subassemblyRuntimeType.GetMethod("GetInputParameters");
                    _GetOutputParametersMethod = subassemblyRuntimeType.GetMethod("GetOutputParameters");
                    string xamlFile = GetXamlFile();
                    // The proxy is built before the status changes, so Available always means the
                    // proxy and all four method handles are set.
                    _subassemblyProxy = Activator.CreateInstance(subassemblyRuntimeType, xamlFile);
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

        static private string GetXamlFile()
        {
            // The XAML file is looked up next to this assembly, not next to the host executable
            // where the runtime DLLs are looked up.
            string baseDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string xamlFile = Path.Combine(baseDirectory, "9c500fc6fe3e4dd282922f0476169544.xaml");
            return xamlFile;
        }

        /// <summary>
        /// Resolves the host error sink lazily, on each failed call, so a working setup never
        /// loads AeccDbMgd.dll through reflection. Reports only NotFound or OutDated; with
        /// Available it records nothing.
        /// </summary>
        static private void ReportError()
        {
            InitializeCorridorState();

            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.NotFound)
            {
                string errorMessage = string.Format("{0} {1}", "Bordstein_mit_Fase_und_Betonmulde", "was created with Subassembly Composer, please visit Autodesk website (http://usa.autodesk.com/adsk/servlet/ps/dl/index?siteID=123112&id=2334440&linkID=9240698) to download the enabler extension.");

                // Both branches pass the same arguments apart from the message: the None code, the
                // Severe level, the text, this subassembly's name as source, and true.
                _recordErrorMethod.Invoke(_corridorState, new object[] { _corridorError_None, _corridorErrorLevel_Severe, errorMessage, "Bordstein_mit_Fase_und_Betonmulde", true });
            }
            else if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.OutDated)
            {
                string errorMessage = string.Format("{0} {1}", "Bordstein_mit_Fase_und_Betonmulde", "was created with newer Subassembly Composer, please visit Autodesk website (http://usa.autodesk.com/adsk/servlet/ps/dl/index?siteID=123112&id=2334440&linkID=9240698) to download the latest enabler extension.");

                _recordErrorMethod.Invoke(_corridorState, new object[] { _corridorError_None, _corridorErrorLevel_Severe, errorMessage, "Bordstein_mit_Fase_und_Betonmulde", true });
            }
        }

        static private void InitializeCorridorState()
        {
            // When this file is absent, the FileNotFoundException passes through ReportError and
            // reaches whoever called the public method.
            string AeccDbMgdPath = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "AeccDbMgd.dll");
            if (File.Exists(AeccDbMgdPath))
            {
                Assembly AeccDbMgd = Assembly.LoadFrom(AeccDbMgdPath);
                Type civilApplicationType = AeccDbMgd.GetType("Autodesk.Civil.ApplicationServices.CivilApplication");
                // ActiveDocument is read as a public static property declared on the application
                // type, and CorridorState is then read as an instance property of that document.
                object activeDocument = civilApplicationType.InvokeMember("ActiveDocument", BindingFlags.GetProperty | BindingFlags.Public | BindingFlags.Static | BindingFlags.DeclaredOnly, null, null, null);
                _corridorState = activeDocument.GetType().InvokeMember("CorridorState", BindingFlags.GetProperty | BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly, null, activeDocument, null);
                _recordErrorMethod = _corridorState.GetType().GetMethod("RecordError");

                Type corridorErrorType = AeccDbMgd.GetType("Autodesk.Civil.Runtime.CorridorError");
                FieldInfo noneField = corridorErrorType.GetField("None");
                // For a static field such as an enum member, GetValue ignores its argument, and
                // the boxed enum value is unboxed straight to int.
                _corridorError_None = ((int)noneField.GetValue(corridorErrorType));

                Type corridorErrorLevelType = AeccDbMgd.GetType("Autodesk.Civil.Runtime.CorridorErrorLevel");
                FieldInfo severeField = corridorErrorLevelType.GetField("Severe");
                _corridorErrorLevel_Severe = ((int)severeField.GetValue(corridorErrorLevelType));
            }
            else
            {
                throw new FileNotFoundException("AeccDbMgd.dll is not found.");
            }
        }
        /// <summary>
        /// Evaluates logical names of parameters in subassembly enabler
        /// </summary>
        public void GetLogicalNames()
        {
            // All four public methods follow the same pattern: call the cached proxy method with
            // no arguments and discard its return value, or report the stored status.
            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
            {
                _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
            }
            else
            {
                ReportError();
                return;
            }
        }
        /// <summary>
        /// Evaluates input parameters in subassembly enabler
        /// </summary>
        public void GetInputParameters()
        {
            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
            {
                _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
            }
            else
            {
                ReportError();
                return;
            }
        }
        /// <summary>
        /// Evaluates output parameters in subassembly enabler
        /// </summary>
        public void GetOutputParameters()
        {
            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
            {
                _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
            }
            else
            {
                ReportError();
                return;
            }
        }
        /// <summary>
        /// Evaluates graphical output codes in subassembly enabler
        /// </summary>
        public void Draw()
        {
            if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
            {
                _DrawMethod.Invoke(_subassemblyProxy, null);
            }
            else
            {
                ReportError();
                return;
            }
        }
    }

    /// <summary>
    /// Holds the outcome of the one-time runtime check, and Available is the only value that lets
    /// the public methods reach the proxy.
    /// </summary>
    internal enum SACRuntimeFilesStatus
    {
        Available,
        NotFound,
        OutDated
    };
}
