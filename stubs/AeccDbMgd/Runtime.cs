// Stand-in for Civil 3D's AeccDbMgd.dll (Autodesk.Civil.Runtime): the corridor state that a
// subassembly reads its parameters from and draws its points, links and shapes into. Civil 3D is
// a CAD host and is not rebuilt; only the members that the subassemblies call are here.
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil.Runtime
{
    public enum CorridorError { None = 0 }

    public enum CorridorErrorLevel { Severe = 3 }

    public enum ParamAccessType { Input, Output, ReadOnly }

    public interface IParam
    {
        string Key { get; }
        string DisplayName { get; set; }
        string Description { get; set; }
        ParamAccessType Access { get; set; }
        object ValueObject { get; }
    }

    public class Param<T> : IParam
    {
        internal Param(string key, T value) { Key = key; Value = value; }
        public string Key { get; }
        public T Value { get; set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public ParamAccessType Access { get; set; }
        public object ValueObject => Value;
    }

    public class ParamLong : Param<int> { internal ParamLong(string key, int value) : base(key, value) { } }
    public class ParamDouble : Param<double> { internal ParamDouble(string key, double value) : base(key, value) { } }
    public class ParamString : Param<string> { internal ParamString(string key, string value) : base(key, value) { } }

    /// <summary>Parameters by name, in the order they were first added.</summary>
    public abstract class ParamCollection<TParam, T> : IEnumerable<TParam> where TParam : Param<T>
    {
        readonly List<TParam> items = new List<TParam>();

        protected abstract TParam Create(string key, T value);

        /// <summary>Adds a parameter or, where the name exists, sets its value.</summary>
        public TParam Add(string key, T value)
        {
            var param = Find(key);
            if (param == null) items.Add(param = Create(key, value));
            else param.Value = value;
            return param;
        }

        /// <summary>The value of the named parameter; throws where no parameter has that name.</summary>
        public T Value(string key)
        {
            var param = Find(key);
            if (param == null) throw new ArgumentException("Parameter not found: " + key, nameof(key));
            return param.Value;
        }

        public bool Contains(string key) => Find(key) != null;

        TParam Find(string key) => items.Find(p => p.Key == key);

        public IEnumerator<TParam> GetEnumerator() => items.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => items.GetEnumerator();
    }

    public class ParamLongCollection : ParamCollection<ParamLong, int>
    {
        protected override ParamLong Create(string key, int value) => new ParamLong(key, value);
    }

    public class ParamDoubleCollection : ParamCollection<ParamDouble, double>
    {
        protected override ParamDouble Create(string key, double value) => new ParamDouble(key, value);
    }

    public class ParamStringCollection : ParamCollection<ParamString, string>
    {
        protected override ParamString Create(string key, string value) => new ParamString(key, value);
    }

    public class RecordedError
    {
        public CorridorError Error;
        public CorridorErrorLevel Level;
        public string Description;
        public string Source;
    }

    public sealed class CorridorState
    {
        public ParamLongCollection ParamsLong { get; } = new ParamLongCollection();
        public ParamDoubleCollection ParamsDouble { get; } = new ParamDoubleCollection();
        public ParamStringCollection ParamsString { get; } = new ParamStringCollection();
        public PointCollection Points { get; } = new PointCollection();
        public LinkCollection Links { get; } = new LinkCollection();
        public ShapeCollection Shapes { get; } = new ShapeCollection();

        /// <summary>Host's side: the station being drawn and the alignment it lies on.</summary>
        public double CurrentStation { get; set; }
        public ObjectId CurrentAlignmentId { get; set; } = new Alignment().ObjectId;

        /// <summary>Host's side: every error recorded, in order.</summary>
        public List<RecordedError> RecordedErrors { get; } = new List<RecordedError>();

        public void RecordError(CorridorError error, CorridorErrorLevel errorLevel, string description, string source, bool showInEventViewer)
        {
            RecordedErrors.Add(new RecordedError { Error = error, Level = errorLevel, Description = description, Source = source });
        }
    }
}
