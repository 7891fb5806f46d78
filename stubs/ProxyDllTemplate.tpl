// Stand-in for Subassembly Composer's proxy template (ProxyDllTemplate.tpl): the library compiled
// from it hands each call to the runtime stand-in's SubassemblyProxy for its xaml file.
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

[assembly: AssemblyVersion("%Version_Proxy%")]

namespace Autodesk.SubassemblyComposer.CivilRuntime
{
    public class %SubassemblyClassName_Proxy%
    {
        readonly object proxy;
        readonly Type proxyType;

        public %SubassemblyClassName_Proxy%()
        {
            string runtimeFile = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Subassembly.CivilRuntime.dll");
            string xamlFile = Path.Combine(Path.GetDirectoryName(GetType().Assembly.Location), "%XamlFileName_Proxy%.xaml");
            proxyType = Assembly.LoadFrom(runtimeFile).GetType("Autodesk.SubassemblyComposer.CivilRuntime.SubassemblyProxy", true);
            proxy = Activator.CreateInstance(proxyType, new object[] { xamlFile });
        }

        public void Draw() { Forward("Draw"); }
        public void GetLogicalNames() { Forward("GetLogicalNames"); }
        public void GetInputParameters() { Forward("GetInputParameters"); }
        public void GetOutputParameters() { Forward("GetOutputParameters"); }

        void Forward(string method)
        {
            proxyType.GetMethod(method).Invoke(proxy, null);
        }
    }
}
