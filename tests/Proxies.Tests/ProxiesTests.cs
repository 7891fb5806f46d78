/*
 * Runs the example host under mono as a child process, once per subassembly part, and checks what
 * it prints. Each part must forward the four proxy calls, in order, with its own xaml file. The
 * four Lichtraum parts also compile a proxy library next to the host and reuse it on later runs.
 * Temporary copies of the host folder test the same parts without the template or the runtime. All
 * tests share the build output folder, so the host, the parts and the runtimes must be built there
 * first.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace Proxies.Tests
{
    public class ProxiesTests
    {
        static readonly string HostDir = AppDomain.CurrentDomain.BaseDirectory;
        /// <summary>
        /// Assert.Equal compares arrays in order, so the proxy's lines must come in exactly this
        /// sequence.
        /// </summary>
        static readonly string[] Calls = { "GetLogicalNames", "GetInputParameters", "GetOutputParameters", "Draw" };

        // Runs the example host as a user does: mono SubassemblyHost.exe <part>.dll Subassembly.<part>;
        // returns what it printed on both streams.
        static string RunHost(string dir, string part, bool succeeds = true)
        {
            // The host path is quoted; the part's library is resolved against WorkingDirectory,
            // and the type to load is "Subassembly." plus the part name.
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(dir, "SubassemblyHost.exe") + "\" " + part + ".dll Subassembly." + part)
            {
                WorkingDirectory = dir,
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            using (var process = Process.Start(info))
            {
                // Standard error is drained in the background while standard output is read, so a
                // full pipe on either stream cannot stall the child before it exits.
                var error = process.StandardError.ReadToEndAsync();
                string output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                // Passes when a zero exit code matches the expected success. A run meant to fail
                // must therefore exit non-zero. The combined output becomes the failure message.
                Assert.True((process.ExitCode == 0) == succeeds, output + error.Result);
                return output + error.Result;
            }
        }

        [Theory]
        [InlineData("GermanSA_Fahrbahn_innerorts", "9e67094832ed404fbc4cdabb124741e1", false)]
        [InlineData("Bordstein_mit_Fase_und_Betonmulde", "9c500fc6fe3e4dd282922f0476169544", false)]
        [InlineData("Lichtraum_Hauptgleis_Wechselstrom_15kV", "e29a466cb84c4136ad10f2e742f7ef61", true)]
        [InlineData("Lichtraum_Hauptgleis_Wechselstrom_25kV", "3f3417c33ae4410388eb93f501b0733c", true)]
        [InlineData("Bordstein_mit_Fase_und_Rinnsteinen", "bc59470bd726442cb569920fd1dbfdcc", false)]
        [InlineData("Lichtraum_Nebengleis_Gleichstrom_3kV", "ed8cd409b70b4e95a374e05761223d1c", true)]
        [InlineData("Bordstein_mit_Fase_und_Mulde_aus_Formsteinen", "16907e57a91a4f73bbcd7fa56e32c3d0", false)]
        [InlineData("Lichtraum_Nebengleis_Gleichstrom_1_5kV", "1f5eae19292a478c9008b4a69a9d3003", true)]
        [InlineData("Bordstein_rechteckig_mit_Mulde_aus_Formsteinen", "878162f880e048569841fbc44cf491e4", false)]
        public void ForwardsTheFourCallsWithItsXamlFile(string part, string xaml, bool compilesProxy)
        {
            string proxyDll = Path.Combine(HostDir, xaml + "_Proxy.dll");
            // Removing the library first means File.Exists below reflects only this run;
            // File.Delete does nothing when the file is absent.
            File.Delete(proxyDll);

            string output = RunHost(HostDir, part);

            // For example, "SubassemblyProxy.Draw: <xaml>.xaml", the format the proxy stub prints.
            var expected = Calls.Select(call => "SubassemblyProxy." + call + ": " + xaml + ".xaml").ToArray();
            // Trim drops any carriage return, and only the proxy's lines are kept, so other host
            // output cannot affect the comparison.
            Assert.Equal(expected, output.Split('\n').Select(l => l.Trim()).Where(l => l.StartsWith("SubassemblyProxy.")).ToArray());
            Assert.Contains("Errors: 0", output);
            Assert.Equal(compilesProxy, File.Exists(proxyDll));
            if (!compilesProxy) return;

            // The next run reuses the library compiled on the first.
            DateTime compiled = File.GetLastWriteTimeUtc(proxyDll);
            // The second run must still forward all four calls.
            Assert.Equal(expected.Length, RunHost(HostDir, part).Split('\n').Count(l => l.Contains(xaml + ".xaml")));
            // An unchanged write time shows the library was loaded, not rebuilt.
            Assert.Equal(compiled, File.GetLastWriteTimeUtc(proxyDll));
        }

        // A new folder holding copies of the given files of the host's folder.
        static string NewHostFolder(params string[] files)
        {
            // The "N" format gives 32 hex digits with no hyphens, so each call gets its own
            // folder.
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            foreach (string file in files)
                File.Copy(Path.Combine(HostDir, file), Path.Combine(dir, file));
            return dir;
        }

        [Theory]
        [InlineData("Lichtraum_Hauptgleis_Wechselstrom_15kV")]
        [InlineData("Lichtraum_Hauptgleis_Wechselstrom_25kV")]
        [InlineData("Lichtraum_Nebengleis_Gleichstrom_3kV")]
        [InlineData("Lichtraum_Nebengleis_Gleichstrom_1_5kV")]
        public void LoadsItsCompiledProxyWhenTheTemplateIsGoneAndFailsWithTheCauseWithoutTheRuntime(string part)
        {
            string dir = NewHostFolder("SubassemblyHost.exe", "AeccDbMgd.dll", "Subassembly.CivilRuntime.dll", "ProxyDllTemplate.tpl", part + ".dll");
            // This folder lacks Subassembly.CivilRuntime.dll, which the compiled proxy needs.
            string bare = NewHostFolder("SubassemblyHost.exe", "AeccDbMgd.dll", "ProxyDllTemplate.tpl", part + ".dll");
            try
            {
                // The first run compiles the proxy library into the copied folder.
                RunHost(dir, part);
                // Once the template is deleted, the next run can only succeed by loading the
                // library compiled above.
                File.Delete(Path.Combine(dir, "ProxyDllTemplate.tpl"));
                Assert.Equal(Calls.Length, RunHost(dir, part).Split('\n').Count(l => l.StartsWith("SubassemblyProxy.")));

                // The proxy can't reach the runtime: the part fails to initialise, naming why.
                string output = RunHost(bare, part, false);
                Assert.Contains("TypeInitializationException", output);
                Assert.Contains("FileNotFoundException", output);
            }
            finally
            {
                Directory.Delete(dir, true);
                Directory.Delete(bare, true);
            }
        }

        [Theory]
        [InlineData("GermanSA_Fahrbahn_innerorts")]
        [InlineData("Bordstein_mit_Fase_und_Betonmulde")]
        [InlineData("Bordstein_mit_Fase_und_Rinnsteinen")]
        [InlineData("Bordstein_mit_Fase_und_Mulde_aus_Formsteinen")]
        [InlineData("Bordstein_rechteckig_mit_Mulde_aus_Formsteinen")]
        public void RecordsASevereErrorPerCallWithoutTheRuntime(string part)
        {
            // Without the runtime and the template, these parts must still exit with code 0.
            string dir = NewHostFolder("SubassemblyHost.exe", "AeccDbMgd.dll", part + ".dll");
            try
            {
                string output = RunHost(dir, part);

                Assert.DoesNotContain("SubassemblyProxy.", output);
                Assert.Contains("Errors: 4", output);
                // There is one Severe line per call, four in all, each naming the part.
                Assert.Equal(4, output.Split('\n').Count(l => l.Trim().StartsWith("Severe None: " + part + " was created with Subassembly Composer, please visit ")));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }
}
