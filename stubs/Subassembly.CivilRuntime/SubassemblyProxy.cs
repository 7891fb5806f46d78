// Stand-in for Subassembly Composer's runtime (Subassembly.CivilRuntime.dll). The engine that
// draws a subassembly from its xaml definition is not rebuilt: each call prints one line naming
// the call and the xaml file, and nothing more.
using System;
using System.IO;

namespace Autodesk.SubassemblyComposer.CivilRuntime
{
    public class SubassemblyProxy
    {
        readonly string xamlFile;

        public SubassemblyProxy(string xamlFile) { this.xamlFile = xamlFile; }

        public void GetLogicalNames() => Report("GetLogicalNames");
        public void GetInputParameters() => Report("GetInputParameters");
        public void GetOutputParameters() => Report("GetOutputParameters");
        public void Draw() => Report("Draw");

        void Report(string call) => Console.WriteLine("SubassemblyProxy." + call + ": " + Path.GetFileName(xamlFile));
    }
}
