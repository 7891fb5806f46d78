// Stand-in for Civil 3D's AeccDbMgd.dll (Autodesk.Civil.DatabaseServices and the few
// Autodesk.AutoCAD.DatabaseServices types needed to open an alignment from its id). Civil 3D is a
// CAD host and is not rebuilt; only the members that the subassemblies call are here.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>
    /// Imitates the Civil 3D alignment, object id and corridor geometry types: a DBObject's id
    /// opens that same object, and each point, link or shape collection numbers its items in the
    /// order they are added.
    /// </summary>
    public enum OpenMode { ForRead = 0, ForWrite = 1 }

    public class DBObject
    {
        public DBObject() { ObjectId = new ObjectId(this); }
        public ObjectId ObjectId { get; }
    }

    public struct ObjectId
    {
        readonly DBObject target;
        internal ObjectId(DBObject target) { this.target = target; }

        /// <summary>
        /// Returns the object at once, whatever the mode; AutoCAD's GetObject instead needs an
        /// active transaction.
        /// </summary>
        public DBObject GetObject(OpenMode mode)
        {
            if (target == null) throw new InvalidOperationException("The object id is null.");
            return target;
        }
    }
}

namespace Autodesk.Civil
{
    public enum SuperelevationCrossSegmentType
    {
        LeftOutShoulder, LeftOutLane, LeftInLane, LeftInShoulder,
        RightInShoulder, RightInLane, RightOutLane, RightOutShoulder
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    using Autodesk.AutoCAD.DatabaseServices;

    public class Alignment : DBObject
    {
        readonly Dictionary<SuperelevationCrossSegmentType, double> crossSlopes = new Dictionary<SuperelevationCrossSegmentType, double>();

        /// <summary>Host's side: the cross slope of one segment type, the same at every station.</summary>
        public void SetCrossSlope(SuperelevationCrossSegmentType crossSegmentType, double slope) => crossSlopes[crossSegmentType] = slope;

        /// <summary>
        /// Ignores the station and smoothing and gives the one slope set for the segment type,
        /// whereas Civil 3D reads the alignment's superelevation at that station.
        /// </summary>
        public double GetCrossSlopeAtStation(double station, SuperelevationCrossSegmentType crossSegmentType, bool applySmoothing)
        {
            double slope;
            if (!crossSlopes.TryGetValue(crossSegmentType, out slope))
                throw new InvalidOperationException("No superelevation " + crossSegmentType + " at station " + station);
            return slope;
        }
    }

    public class CodeCollection : List<string> { }

    public class Point
    {
        public int Index { get; internal set; }
        public double Offset { get; set; }
        public double Elevation { get; set; }
        public CodeCollection Codes { get; } = new CodeCollection();
    }

    public class Link
    {
        public int Index { get; internal set; }
        public Point[] Points { get; internal set; }
        public CodeCollection Codes { get; } = new CodeCollection();
    }

    public class Shape
    {
        public int Index { get; internal set; }
        public Link[] Links { get; internal set; }
        public CodeCollection Codes { get; } = new CodeCollection();
    }

    /// <summary>Items in the order they were added; each gets the next index.</summary>
    public class ItemCollection<T> : IEnumerable<T>
    {
        protected readonly List<T> items = new List<T>();
        public int Count => items.Count;
        public T this[int index] => items[index];
        public IEnumerator<T> GetEnumerator() => items.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => items.GetEnumerator();

        protected static void AddCode(CodeCollection codes, string code)
        {
            if (!string.IsNullOrEmpty(code)) codes.Add(code);
        }
    }

    public class PointCollection : ItemCollection<Point>
    {
        public Point Add(double offset, double elevation, string code = "")
        {
            var point = new Point { Index = Count, Offset = offset, Elevation = elevation };
            AddCode(point.Codes, code);
            items.Add(point);
            return point;
        }
    }

    public class LinkCollection : ItemCollection<Link>
    {
        public Link Add(Point point1, Point point2, string code) => Add(new[] { point1, point2 }, code);

        public Link Add(Point[] points, string code = "")
        {
            var link = new Link { Index = Count, Points = (Point[])points.Clone() };
            AddCode(link.Codes, code);
            items.Add(link);
            return link;
        }
    }

    public class ShapeCollection : ItemCollection<Shape>
    {
        public Shape Add(Link[] links, string code = "")
        {
            var shape = new Shape { Index = Count, Links = (Link[])links.Clone() };
            AddCode(shape.Codes, code);
            items.Add(shape);
            return shape;
        }
    }
}

namespace Autodesk.Civil.ApplicationServices
{
    using Autodesk.Civil.Runtime;

    public class CivilDocument
    {
        /// <summary>Host's side: a fresh corridor state may be set before each subassembly.</summary>
        public CorridorState CorridorState { get; set; } = new CorridorState();
    }

    public static class CivilApplication
    {
        public static CivilDocument ActiveDocument { get; } = new CivilDocument();
    }
}
