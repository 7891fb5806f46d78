// The example host: does Civil 3D's part for one subassembly and no more. It loads the assembly,
// creates the class, calls GetLogicalNames, GetInputParameters and GetOutputParameters, sets the
// user's values, sets the station's superelevation cross slopes, calls Draw and prints the result.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.Runtime;

namespace SubassemblyHost
{
    /// <summary>
    /// Drives one subassembly class through the same call order the host uses, with all steps
    /// sharing a single CorridorState read once from the active document. Parameter values and
    /// cross slopes set between the three setup calls and Draw are what Draw sees in that shared
    /// state. Any argument Set does not recognise ends the run with exit code 1 before Draw runs.
    /// Too few arguments give exit code 2.
    /// </summary>
    public static class Program
    {
        static readonly CultureInfo Invariant = CultureInfo.InvariantCulture;

        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: SubassemblyHost.exe <assembly> <class> [name=value ...] [<SuperelevationCrossSegmentType>=<slope> ...]");
                return 2;
            }
            string assemblyFile = args[0];
            if (!File.Exists(assemblyFile))
                assemblyFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, assemblyFile);
            Type type = Assembly.LoadFrom(assemblyFile).GetType(args[1], true);
            // Passing true lets a non-public parameterless constructor be used.
            object subassembly = Activator.CreateInstance(type, true);
            CorridorState state = CivilApplication.ActiveDocument.CorridorState;

            // These run before the argument loop, so Set checks names against whatever these calls
            // left in the parameter collections.
            Call(subassembly, "GetLogicalNames");
            Call(subassembly, "GetInputParameters");
            Call(subassembly, "GetOutputParameters");

            int exitCode = 0;
            foreach (string arg in args.Skip(2))
            {
                // Every argument is checked before exiting, so all unknown names are reported in
                // one run.
                if (Set(state, arg)) continue;
                Console.Error.WriteLine("unknown parameter: " + arg.Split('=')[0]);
                exitCode = 1;
            }
            if (exitCode != 0) return exitCode;

            Call(subassembly, "Draw");
            Print(state);
            return 0;
        }

        /// <summary>
        /// Sets one "name=value" on the parameter of that name, or, where the name is a
        /// SuperelevationCrossSegmentType, that cross slope on the alignment; false for an unknown name.
        /// </summary>
        public static bool Set(CorridorState state, string arg)
        {
            // The split is at the first '=', so later '=' signs stay in the value. "Width=3.5"
            // gives name "Width" and value "3.5". An argument without '=' gets an empty value.
            int equals = arg.IndexOf('=');
            string name = equals < 0 ? arg : arg.Substring(0, equals);
            string value = equals < 0 ? "" : arg.Substring(equals + 1);
            SuperelevationCrossSegmentType segmentType;
            // Segment types are tried before parameter names, and Enum.TryParse also accepts
            // numeric strings, so "2=0.02" is taken as a segment type. Malformed numbers throw
            // FormatException rather than returning false.
            if (Enum.TryParse(name, out segmentType))
                ((Alignment)state.CurrentAlignmentId.GetObject(OpenMode.ForWrite)).SetCrossSlope(segmentType, double.Parse(value, Invariant));
            else if (state.ParamsLong.Contains(name))
                state.ParamsLong.Add(name, int.Parse(value, Invariant));
            else if (state.ParamsDouble.Contains(name))
                state.ParamsDouble.Add(name, double.Parse(value, Invariant));
            else if (state.ParamsString.Contains(name))
                state.ParamsString.Add(name, value);
            else
                return false;
            return true;
        }

        static void Call(object subassembly, string method)
        {
            try
            {
                subassembly.GetType().GetMethod(method, BindingFlags.Public | BindingFlags.Instance).Invoke(subassembly, null);
            }
            catch (TargetInvocationException e)
            {
                // Throwing the inner exception shows the subassembly's own exception instead of
                // the reflection wrapper, but its stack trace restarts here.
                throw e.InnerException;
            }
        }

        /// <summary>
        /// The format drops trailing zeros and rounds to six decimals, so 2.50 prints as 2.5 and
        /// 0.1234567 prints as 0.123457.
        /// </summary>
        static string Number(double value) => value.ToString("0.######", Invariant);

        static void Print(CorridorState state)
        {
            Console.WriteLine("Points: " + state.Points.Count);
            foreach (var p in state.Points)
                Console.WriteLine("  P{0}  offset {1}  elevation {2}  codes [{3}]", p.Index, Number(p.Offset), Number(p.Elevation), string.Join(",", p.Codes));
            Console.WriteLine("Links: " + state.Links.Count);
            foreach (var l in state.Links)
                Console.WriteLine("  L{0}  points {1}  codes [{2}]", l.Index, string.Join("-", l.Points.Select(p => "P" + p.Index)), string.Join(",", l.Codes));
            Console.WriteLine("Shapes: " + state.Shapes.Count);
            // A null link slot in a shape prints as "-".
            foreach (var s in state.Shapes)
                Console.WriteLine("  S{0}  links {1}  codes [{2}]", s.Index, string.Join(",", s.Links.Select(l => l == null ? "-" : "L" + l.Index)), string.Join(",", s.Codes));
            Console.WriteLine("Parameters:");
            // Cast to IParam gives the three collections one element type, so they print as one
            // list: long, then double, then string parameters.
            foreach (IParam p in state.ParamsLong.Cast<IParam>().Concat(state.ParamsDouble).Concat(state.ParamsString))
                Console.WriteLine("  {0} = {1}  ({2})", p.Key, p.ValueObject is double d ? Number(d) : p.ValueObject, p.Access);
            Console.WriteLine("Errors: " + state.RecordedErrors.Count);
            foreach (var e in state.RecordedErrors)
                Console.WriteLine("  {0} {1}: {2} ({3})", e.Level, e.Error, e.Description, e.Source);
        }
    }
}
