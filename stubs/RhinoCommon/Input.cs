// A stand-in for the Rhino host (see README.md): its command line is the console.
// GetPoint prints its prompt and reads one line of standard input:
//   "x,y,z" (or "x,y")  a point: the dynamic draw runs for it, then Get returns Point;
//   "Name=Value"        sets that option (a number, or an enum list value by name), returns Option;
//   "Name"              picks that option, returns Option;
//   empty line or end of input: Cancel. Anything else is refused and the next line is read.
// GetObject reads nothing: it offers every object of the active document, in order, to its filter.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.Input
{
    public enum GetResult { Cancel, Nothing, Option, Point, Object }
}

namespace Rhino.Input.Custom
{
    public class OptionDouble
    {
        readonly bool hasLowerLimit;
        readonly double lowerLimit;
        public OptionDouble(double initialValue, bool setLowerLimit, double limit)
        {
            CurrentValue = initialValue; hasLowerLimit = setLowerLimit; lowerLimit = limit;
        }
        public double CurrentValue { get; set; }
        internal bool Accepts(double v) => !hasLowerLimit || v >= lowerLimit;
    }

    /// <summary>The prompt and command line options shared by GetPoint and GetObject. Option indices start at 1.</summary>
    public abstract class GetBaseClass
    {
        class Opt { public string Name; public OptionDouble Number; public Type EnumType; public object EnumValue; }
        readonly List<Opt> options = new List<Opt>();
        string prompt = "";
        int optionIndex = -1;
        internal GetResult result = GetResult.Nothing;

        public void SetCommandPrompt(string prompt) { this.prompt = prompt; }

        int AddOpt(Opt o) { options.Add(o); return options.Count; }
        public int AddOption(string englishOption) => AddOpt(new Opt { Name = englishOption });
        public int AddOptionDouble(string englishName, OptionDouble numberValue, string prompt = null) => AddOpt(new Opt { Name = englishName, Number = numberValue });
        public int AddOptionEnumList<T>(string englishOptionName, T defaultValue) where T : struct, Enum =>
            AddOpt(new Opt { Name = englishOptionName, EnumType = typeof(T), EnumValue = defaultValue });

        /// <summary>The index of the option the last Get picked.</summary>
        public int OptionIndex() => optionIndex;
        /// <summary>The value of the enum list option the last Get picked.</summary>
        public T GetSelectedEnumValue<T>() where T : struct, Enum => (T)options[optionIndex - 1].EnumValue;

        public Result CommandResult() =>
            result == GetResult.Cancel ? Result.Cancel : result == GetResult.Nothing ? Result.Nothing : Result.Success;

        /// <summary>Prints the prompt and reads lines until one is a point (handled by onPoint), an option, empty or the end.</summary>
        internal GetResult ReadCommandLine(Func<Point3d, bool> onPoint)
        {
            optionIndex = -1;
            while (true)
            {
                Console.Write(prompt + (options.Count == 0 ? "" : " ( " + string.Join(" ", options.Select(Show)) + " )") + ": ");
                string line = Console.In.ReadLine();
                if (string.IsNullOrWhiteSpace(line)) return result = GetResult.Cancel;
                line = line.Trim();
                string[] xyz = line.Split(',');
                var c = CultureInfo.InvariantCulture;
                if ((xyz.Length == 2 || xyz.Length == 3) && xyz.All(s => double.TryParse(s, NumberStyles.Float, c, out _)))
                {
                    var p = new Point3d(double.Parse(xyz[0], c), double.Parse(xyz[1], c), xyz.Length == 3 ? double.Parse(xyz[2], c) : 0);
                    if (onPoint(p)) return result = GetResult.Point;
                }
                string[] nv = line.Split(new[] { '=' }, 2);
                int i = options.FindIndex(o => string.Equals(o.Name, nv[0].Trim(), StringComparison.OrdinalIgnoreCase));
                if (i >= 0 && (nv.Length == 1 || SetValue(options[i], nv[1].Trim())))
                {
                    optionIndex = i + 1;
                    return result = GetResult.Option;
                }
                Console.WriteLine("Unknown command option or invalid value: " + line);
            }
        }

        static string Show(Opt o) => o.Number != null ? o.Name + "=" + o.Number.CurrentValue.ToString(CultureInfo.InvariantCulture)
            : o.EnumType != null ? o.Name + "=" + o.EnumValue : o.Name;

        static bool SetValue(Opt o, string value)
        {
            if (o.Number != null && double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out double d) && o.Number.Accepts(d))
            {
                o.Number.CurrentValue = d;
                return true;
            }
            string name = o.EnumType == null ? null : Enum.GetNames(o.EnumType).FirstOrDefault(n => string.Equals(n, value, StringComparison.OrdinalIgnoreCase));
            if (name == null) return false;
            o.EnumValue = Enum.Parse(o.EnumType, name);
            return true;
        }
    }

    public class GetPointDrawEventArgs : DrawEventArgs
    {
        internal GetPointDrawEventArgs(RhinoDoc doc, Point3d currentPoint) : base(doc, doc.Views.ActiveView.ActiveViewport) { CurrentPoint = currentPoint; }
        public Point3d CurrentPoint { get; }
    }

    public class GetPoint : GetBaseClass
    {
        Point3d point = Point3d.Unset;
        bool constrain;

        public event EventHandler<GetPointDrawEventArgs> DynamicDraw;

        /// <summary>When true, a point read is projected onto the active construction plane.</summary>
        public bool ConstrainToConstructionPlane(bool throughBasePoint) { constrain = throughBasePoint; return true; }

        /// <summary>Reads the command line (see the top of this file).</summary>
        public GetResult Get() => ReadCommandLine(p =>
        {
            RhinoDoc doc = RhinoDoc.ActiveDoc;
            if (constrain) p = doc.Views.ActiveView.ActiveViewport.ConstructionPlane().ClosestPoint(p);
            point = p;
            OnDynamicDraw(new GetPointDrawEventArgs(doc, p));
            return true;
        });

        /// <summary>The point of the last Get.</summary>
        public Point3d Point() => point;

        protected virtual void OnDynamicDraw(GetPointDrawEventArgs e) => DynamicDraw?.Invoke(this, e);
    }

    public class GetObject : GetBaseClass
    {
        readonly List<ObjRef> picked = new List<ObjRef>();

        public virtual bool CustomGeometryFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex) => true;

        /// <summary>Picks the first object of the active document the filter accepts.</summary>
        public GetResult Get() => GetMultiple(1, 1);

        /// <summary>Picks the accepted objects, at most maximumNumber (0: all); Cancel when fewer than minimumNumber (at least 1).</summary>
        public GetResult GetMultiple(int minimumNumber, int maximumNumber)
        {
            picked.Clear();
            foreach (RhinoObject o in RhinoDoc.ActiveDoc.Objects)
            {
                if (maximumNumber > 0 && picked.Count >= maximumNumber) break;
                if (CustomGeometryFilter(o, o.Geometry, default(ComponentIndex))) picked.Add(new ObjRef(o));
            }
            return result = picked.Count >= Math.Max(1, minimumNumber) ? GetResult.Object : GetResult.Cancel;
        }

        public int ObjectCount => picked.Count;
        public ObjRef Object(int index) => picked[index];
        public ObjRef[] Objects() => picked.ToArray();
    }
}
