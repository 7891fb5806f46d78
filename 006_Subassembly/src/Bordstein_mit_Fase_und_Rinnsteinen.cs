using System;
using System.Reflection;
using System.IO;
using System.Windows.Forms;

namespace Subassembly {

  internal enum SACRuntimeFilesStatus { Available, NotFound, OutDated };

  /// <summary>
  /// Each public method forwards to the runtime proxy when the runtime status is Available and
  /// otherwise records a severe corridor error; all state is static and set once by the type
  /// initializer.
  /// </summary>
  public class Bordstein_mit_Fase_und_Rinnsteinen {
    static Bordstein_mit_Fase_und_Rinnsteinen () {
      // NotFound is the default, so any early exit leaves the public methods on the error path.
      _SACRuntimeFilesStatus = SACRuntimeFilesStatus.NotFound;
      
      // Set the location of the assemblies under this same folder.
      string executionFolder = Path.GetDirectoryName (Application.ExecutablePath);
      string assemblyFile = Path.Combine (executionFolder, "Subassembly.CivilRuntime.dll");
      
      if (File.Exists (assemblyFile)) {
        Assembly assembly = Assembly.LoadFrom (assemblyFile);
        // The runtime must be at least as new as this assembly; an older runtime is marked
        // OutDated and every public call then only reports an error instead of invoking it.
        if (assembly.GetName ().Version >= Assembly.GetExecutingAssembly ().GetName().Version) {
          // Passing true makes a missing proxy type throw rather than return null, so the type
          // initializer fails instead of leaving Available set with null methods.
          Type proxyType = assembly.GetType ("Autodesk.SubassemblyComposer.CivilRuntime.SubassemblyProxy", true);
          
          _DrawMethod = proxyType.GetMethod ("Draw");
          _GetLogicalNamesMethod = proxyType.GetMethod ("GetLogicalNames");
          _GetInputParametersMethod = proxyType.GetMethod ("GetInputParameters");
          _GetOutputParametersMethod = proxyType.GetMethod ("GetOutputParameters");
        
          string xamlFile = GetXamlFile ();
          // The proxy is constructed with the XAML path taken from this assembly's folder, while
          // the runtime itself is looked up next to the host executable.
          _subassemblyProxy = Activator.CreateInstance (proxyType, xamlFile);
          _SACRuntimeFilesStatus = SACRuntimeFilesStatus.Available;
        } else {
          _SACRuntimeFilesStatus = SACRuntimeFilesStatus.OutDated;
        }
      } else {
        _SACRuntimeFilesStatus = SACRuntimeFilesStatus.NotFound;
      }
    }
    
    //This method returns the Profiler XAML file full path
    private static string GetXamlFile () {
      string codepath = Assembly.GetExecutingAssembly().Location;
      string codefolder = Path.GetDirectoryName (codepath);
      string filename = Path.Combine (codefolder, "bc59470bd726442cb569920fd1dbfdcc.xaml");
      return filename;
    }

    /// <summary>
    /// Corridor state is resolved lazily on each failure, so the host assembly is only loaded
    /// when an error actually needs reporting.
    /// </summary>
    private static void ReportError () {
      //Get the Corridor State used for error reporting
      InitializeCorridorState();
      
      if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.NotFound) {
        //Report error if Subassembly.CivilRuntime.dll is not found
        string errorMsg = 
            string.Format("{0} was created with Subassembly Composer, please visit Autodesk website " +
                          "({1}) to download the enabler extension.", 
                          "Bordstein_mit_Fase_und_Rinnsteinen", @"http://usa.autodesk.com/adsk/servlet/ps/dl/index?siteID=123112&id=2334440&linkID=9240698");

        // Argument order must match RecordError's parameters: error code, level, message, source
        // name and a final flag.
        _recordErrorMethod.Invoke (_corridorState, 
          new object[] {_corridorError_None, _corridorErrorLevel_Severe, errorMsg, "Bordstein_mit_Fase_und_Rinnsteinen", true});
      } else if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.OutDated) {
        //Report error if Subassembly.CivilRuntime.dll is old
        string error = 
            string.Format("{0} was created with newer Subassembly Composer, please visit Autodesk website ({1}) to download the latest enabler extension.", 
                          "Bordstein_mit_Fase_und_Rinnsteinen", @"http://usa.autodesk.com/adsk/servlet/ps/dl/index?siteID=123112&id=2334440&linkID=9240698");

        _recordErrorMethod.Invoke (_corridorState, 
          new object[] {_corridorError_None, _corridorErrorLevel_Severe, error, "Bordstein_mit_Fase_und_Rinnsteinen", true});
      }
    }

    /// <summary>
    /// Reads the active document's CorridorState and the integer values of CorridorError.None and
    /// CorridorErrorLevel.Severe by reflection, so this assembly needs no compile-time reference to
    /// the host libraries.
    /// </summary>
    private static void InitializeCorridorState () {
      string executionFolder = Path.GetDirectoryName (Application.ExecutablePath);
      string aeccDbMgdFile = Path.Combine (executionFolder, "AeccDbMgd.dll");
      
      if (File.Exists (aeccDbMgdFile)) {
        Assembly assembly = Assembly.LoadFrom (aeccDbMgdFile);
        Type civilApplicationType = assembly.GetType ("Autodesk.Civil.ApplicationServices.CivilApplication");
        object doc = civilApplicationType.InvokeMember ("ActiveDocument",
                       BindingFlags.DeclaredOnly | BindingFlags.Public | BindingFlags.Static | BindingFlags.GetProperty, 
                       null, null,  null);
        _corridorState = doc.GetType().InvokeMember ("CorridorState", 
                           BindingFlags.DeclaredOnly | BindingFlags.Public | BindingFlags.Instance | BindingFlags.GetProperty, 
                           null, doc, null);
        _recordErrorMethod = _corridorState.GetType().GetMethod ("RecordError");
        
        Type corridorErrorType = assembly.GetType ("Autodesk.Civil.Runtime.CorridorError");
        FieldInfo errorField = corridorErrorType.GetField ("None");
        // Static fields are read with the type passed as the target; the value is unboxed as int,
        // so the enum's underlying type must be int or the cast throws.
        _corridorError_None = (int)(errorField.GetValue (corridorErrorType));
        
        Type errorLevelType = assembly.GetType ("Autodesk.Civil.Runtime.CorridorErrorLevel");
        FieldInfo levelField = errorLevelType.GetField ("Severe");
        _corridorErrorLevel_Severe = (int)(levelField.GetValue (errorLevelType));
      } else {
        // Without the host library no error can be recorded, so the failure surfaces as an
        // exception to the caller.
        throw new FileNotFoundException ("AeccDbMgd.dll is not found.");
      }
    }
    
    //Invoke CivilRuntime to get the logical names of the subassembly
    public void GetLogicalNames () {
      // The status check guards every invoke, because the MethodInfo fields and proxy stay null
      // unless the runtime loaded and passed the version check.
      if(_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
        _GetLogicalNamesMethod.Invoke (_subassemblyProxy, null);
      else
        ReportError();
    }
    
    //Invoke CivilRuntime to get the input parameters of the subassembly
    public void GetInputParameters () {
      if(_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
        _GetInputParametersMethod.Invoke (_subassemblyProxy, null);
      else
        ReportError();
    }

    //Invoke CivilRuntime to get the output parameters of the subassembly
    public void GetOutputParameters () {
      if(_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
        _GetOutputParametersMethod.Invoke (_subassemblyProxy, null);
      else
        ReportError();
    }

    //Inovke CivilRuntime to draw subassemblies based on value of the _subassemblyProxy object and _DrawMethod
    public void Draw () {
      if(_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
        _DrawMethod.Invoke (_subassemblyProxy, null);
      else
        ReportError();
    }

    //Runtime library object for profile drawing
    private static object _subassemblyProxy;

    //Matched runtime library method SubassemblyProxy.Draw used to draw profile
    private static MethodInfo _DrawMethod;
    private static MethodInfo _GetLogicalNamesMethod;
    private static MethodInfo _GetInputParametersMethod;
    private static MethodInfo _GetOutputParametersMethod;

    // Status of the SAC runtime assemblies.
    private static SACRuntimeFilesStatus _SACRuntimeFilesStatus;
    
    private static object _corridorState;
    private static MethodInfo _recordErrorMethod;
    private static int _corridorError_None;
    private static int _corridorErrorLevel_Severe;
  }
}
