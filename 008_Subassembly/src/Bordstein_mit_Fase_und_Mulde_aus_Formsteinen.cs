/*
 * Forwards subassembly calls from the host to a runtime assembly that is loaded by reflection from
 * the host executable's folder. The static constructor checks that the runtime exists and is at
 * least as new as this assembly. It then binds the proxy's four methods and builds the proxy from
 * a XAML file, storing the outcome in a shared status field. Each public method forwards to the
 * proxy only when that status is Available. Otherwise it records a severe error on the active
 * document's corridor state, which is looked up by reflection only at that point.
 */
using System;
using System.Reflection;
using System.IO;
using System.Windows.Forms;

namespace Subassembly
{
	public class Bordstein_mit_Fase_und_Mulde_aus_Formsteinen
	{
		/// <summary>
		/// Static, so one proxy built from one XAML file serves every instance of this class.
		/// </summary>
		static object _subassemblyProxy = null;
		static MethodInfo _DrawMethod = null;
		static MethodInfo _GetLogicalNamesMethod = null;
		static MethodInfo _GetInputParametersMethod = null;
		static MethodInfo _GetOutputParametersMethod = null;

		/// <summary>
		/// Every branch of the static constructor overwrites this, so the initializer only matters
		/// before that constructor runs.
		/// </summary>
		static SACRuntimeFilesStatus _SACRuntimeFilesStatus = SACRuntimeFilesStatus.NotFound;

		static Bordstein_mit_Fase_und_Mulde_aus_Formsteinen()
		{
			String executingFolder = Path.GetDirectoryName(Application.ExecutablePath);
			String sacRuntimeFile = Path.Combine(executingFolder, "Subassembly.CivilRuntime.dll");
			if (File.Exists(sacRuntimeFile))
			{
				Assembly asm = Assembly.LoadFrom(sacRuntimeFile);
				// A newer or equal runtime passes: a runtime at 1.2 with this assembly at 1.3
				// leads to OutDated, while 1.3 with 1.3 leads to Available.
				if (asm.GetName().Version >= Assembly.GetExecutingAssembly().GetName().Version)
				{
					// Passing true makes a missing type throw instead of returning null, so the
					// status never reaches Available with unbound methods.
					Type type = asm.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SubassemblyProxy", true);
					_DrawMethod = type.GetMethod("Draw");
					_GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
					_GetInputParametersMethod = type.GetMethod("GetInputParameters");
					_GetOutputParametersMethod = type.GetMethod("GetOutputParameters");

					String xamlFile = GetXamlFile();
					_subassemblyProxy = Activator.CreateInstance(type, xamlFile);

					// Set only after binding and construction succeed, so Available means every
					// MethodInfo and the proxy are non-null.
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

		static string GetXamlFile()
		{
			// The XAML is looked up beside this assembly's own location, which may differ from the
			// executable folder used for the runtime DLL.
			var xamlFolder = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
			var xamlFile = Path.Combine(xamlFolder, "16907e57a91a4f73bbcd7fa56e32c3d0.xaml");
			return xamlFile;
		}

		const String _componentName = "Bordstein_mit_Fase_und_Mulde_aus_Formsteinen";

		/// <summary>
		/// Does nothing when the status is Available, since neither branch matches.
		/// </summary>
		static void ReportError()
		{
			// The corridor state is fetched lazily on each error, so AeccDbMgd.dll is loaded only
			// when there is an error to report, and the error goes to the active document.
			InitializeCorridorState();

			if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.NotFound)
			{
				String message = String.Format("{0} was created with Subassembly Composer, please visit Autodesk website (http://usa.autodesk.com/adsk/servlet/ps/dl/index?siteID=123112&id=2334440&linkID=9240698) to download the enabler extension.", _componentName);
				// Argument order is error code, error level, message, source name and a flag,
				// matching the RecordError parameters as called here.
				recordErrorMethod.Invoke(corridorState, new object[] {corridorError_None, corridorErrorLevel_Severe, message, _componentName, true});
			}
			else if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.OutDated)
			{
				String message = String.Format("{0} was created with newer Subassembly Composer, please visit Autodesk website (http://usa.autodesk.com/adsk/servlet/ps/dl/index?siteID=123112&id=2334440&linkID=9240698) to download the latest enabler extension.", _componentName);
				recordErrorMethod.Invoke(corridorState, new object[] { corridorError_None, corridorErrorLevel_Severe, message, _componentName, true });
			}
		}

		static object corridorState = null;
		static MethodInfo recordErrorMethod = null;
		/// <summary>
		/// Filled from the host's enum fields at error time rather than hard-coded, so they follow
		/// the loaded assembly's values.
		/// </summary>
		static int corridorError_None;
		static int corridorErrorLevel_Severe;

		static void InitializeCorridorState()
		{
			String executingFolder = Path.GetDirectoryName(Application.ExecutablePath);
			String dllfile = Path.Combine(executingFolder, "AeccDbMgd.dll");
			if (File.Exists(dllfile))
			{
				Assembly aeccDbMgdAssembly = Assembly.LoadFrom(dllfile);
				Type civilApplication = aeccDbMgdAssembly.GetType("Autodesk.Civil.ApplicationServices.CivilApplication");
				// Reads a static property, so no target object is passed.
				object doc = civilApplication.InvokeMember("ActiveDocument", BindingFlags.GetProperty | BindingFlags.Static | BindingFlags.Public | BindingFlags.DeclaredOnly, null, null, null);
				corridorState = doc.GetType().InvokeMember("CorridorState", BindingFlags.GetProperty | BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly, null, doc, null);
				recordErrorMethod = corridorState.GetType().GetMethod("RecordError");
				Type corridorErrorType = aeccDbMgdAssembly.GetType("Autodesk.Civil.Runtime.CorridorError");
                FieldInfo field = corridorErrorType.GetField("None");
                // The enum field's value is cast to int so it can be passed through the object
                // array to RecordError.
                corridorError_None = (int)field.GetValue(corridorErrorType);
                Type corridorErrorLevelType = aeccDbMgdAssembly.GetType("Autodesk.Civil.Runtime.CorridorErrorLevel");
                field = corridorErrorLevelType.GetField("Severe");
                corridorErrorLevel_Severe = (int)field.GetValue(corridorErrorLevelType);
            }
			else
			{
				// When this throws, ReportError records nothing and the exception reaches the
				// caller of the public method.
				throw new System.IO.FileNotFoundException("AeccDbMgd.dll is not found.");
			}
		}

		public void GetLogicalNames()
		{
			if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
				_GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
			else
				ReportError();

		}

		public void GetInputParameters()
		{
			if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
				_GetInputParametersMethod.Invoke(_subassemblyProxy, null);
			else
				ReportError();
		}

		public void GetOutputParameters()
		{
			if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
				_GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
			else
				ReportError();
		}

		public void Draw()
		{
			if (_SACRuntimeFilesStatus == SACRuntimeFilesStatus.Available)
				_DrawMethod.Invoke(_subassemblyProxy, null);
			else
				ReportError();

		}
	}

	/// <summary>
	/// Records the outcome of the static constructor's runtime check, which decides whether calls
	/// are forwarded or reported.
	/// </summary>
	enum SACRuntimeFilesStatus
	{
		Available,
		NotFound,
		OutDated
	}
}
