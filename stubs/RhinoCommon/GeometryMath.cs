// Stand-in for the Rhino host (not vendor code): points, vectors, planes, transforms, boxes and
// the small value types 003 and 006 call, written from their callers and computed for real.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino
{
    /// <summary>
    /// In this stub UnsetValue is -1.0e308, unlike RhinoCommon, where RhinoMath.UnsetValue is
    /// -1.23432101234321e+308. A value compared against the real constant, or written out and read
    /// back by the real host, would therefore not count as unset here.
    /// </summary>
    public static class RhinoMath
    {
        /// <summary>The stand-in's "no value" marker (Point3d.Unset holds it in every coordinate).</summary>
        public const double UnsetValue = -1.0e308;
        public static double ToRadians(double degrees) => degrees * Math.PI / 180.0;
    }
}

namespace Rhino.Geometry
{
    public struct Point3d : IComparable<Point3d>
    {
        public Point3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; }
        public static Point3d Origin => new Point3d(0, 0, 0);
        public static Point3d Unset => new Point3d(RhinoMath.UnsetValue, RhinoMath.UnsetValue, RhinoMath.UnsetValue);
        public double DistanceTo(Point3d other) => (this - other).Length;
        public int CompareTo(Point3d other)
        {
            int c = X.CompareTo(other.X);
            if (c == 0) c = Y.CompareTo(other.Y);
            return c != 0 ? c : Z.CompareTo(other.Z);
        }
        public void Transform(Transform xform) { this = xform.Apply(this); }
        public static Point3d operator +(Point3d a, Point3d b) => new Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Point3d operator +(Point3d a, Vector3d b) => new Point3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Point3d operator -(Point3d a, Vector3d b) => new Point3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3d operator -(Point3d a, Point3d b) => new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Point3d operator *(Point3d a, double t) => new Point3d(a.X * t, a.Y * t, a.Z * t);
        public static Point3d operator /(Point3d a, double t) => new Point3d(a.X / t, a.Y / t, a.Z / t);
        public static bool operator ==(Point3d a, Point3d b) => a.X == b.X && a.Y == b.Y && a.Z == b.Z;
        public static bool operator !=(Point3d a, Point3d b) => !(a == b);
        public static explicit operator Point3d(Vector3d v) => new Point3d(v.X, v.Y, v.Z);
        public override bool Equals(object obj) => obj is Point3d p && p == this;
        public override int GetHashCode() => X.GetHashCode() ^ (Y.GetHashCode() * 31) ^ (Z.GetHashCode() * 17);
        public override string ToString() => FormattableString.Invariant($"{X},{Y},{Z}");
    }

    public struct Vector3d
    {
        public Vector3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public Vector3d(Vector3d v) : this(v.X, v.Y, v.Z) { }
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; }
        public static Vector3d XAxis => new Vector3d(1, 0, 0);
        public static Vector3d YAxis => new Vector3d(0, 1, 0);
        public static Vector3d ZAxis => new Vector3d(0, 0, 1);
        public double Length => Math.Sqrt(X * X + Y * Y + Z * Z);
        public bool Unitize()
        {
            double l = Length;
            if (l == 0) return false;
            this = this * (1 / l);
            return true;
        }
        public bool Reverse() { this = this * -1; return true; }
        /// <summary>Turns the vector by angle (radians) about axis, right-handed.</summary>
        public bool Rotate(double angleRadians, Vector3d axis)
        {
            if (!axis.Unitize()) return false;
            double c = Math.Cos(angleRadians), s = Math.Sin(angleRadians);
            this = this * c + Cross(axis, this) * s + axis * (axis * this * (1 - c));
            return true;
        }
        /// <summary>1: same direction within the angle, -1: opposite, 0: not parallel (or a zero vector).</summary>
        public int IsParallelTo(Vector3d other, double angleTolerance)
        {
            double a = VectorAngle(this, other);
            if (a == RhinoMath.UnsetValue) return 0;
            if (a <= angleTolerance) return 1;
            return a >= Math.PI - angleTolerance ? -1 : 0;
        }
        public void Transform(Transform xform) { this = xform.Apply(this); }
        /// <summary>Angle in radians between 0 and pi; UnsetValue when either vector is zero.</summary>
        public static double VectorAngle(Vector3d a, Vector3d b)
        {
            double l = a.Length * b.Length;
            if (l == 0) return RhinoMath.UnsetValue;
            return Math.Acos(Math.Max(-1, Math.Min(1, a * b / l)));
        }
        internal static Vector3d Cross(Vector3d a, Vector3d b) =>
            new Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
        public static Vector3d operator *(Vector3d v, double t) => new Vector3d(v.X * t, v.Y * t, v.Z * t);
        public static double operator *(Vector3d a, Vector3d b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;
        public static Vector3d operator +(Vector3d a, Vector3d b) => new Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3d operator -(Vector3d a, Vector3d b) => new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public override string ToString() => FormattableString.Invariant($"{X},{Y},{Z}");
    }

    public struct Point2d
    {
        public Point2d(double x, double y) { X = x; Y = y; }
        public double X { get; set; }
        public double Y { get; set; }
    }

    public struct Vector2d
    {
        public Vector2d(double x, double y) { X = x; Y = y; }
        /// <summary>
        /// X and Y have no setters in this stub, unlike RhinoCommon's Vector2d, whose components
        /// can be assigned one by one.
        /// </summary>
        public double X { get; }
        public double Y { get; }
    }

    public struct Interval
    {
        public Interval(double t0, double t1) { T0 = t0; T1 = t1; }
        /// <summary>
        /// T0 and T1 are read-only here, unlike RhinoCommon's Interval, where both can be set;
        /// changing an end in this stub means building a new Interval.
        /// </summary>
        public double T0 { get; }
        public double T1 { get; }
        public double Min => Math.Min(T0, T1);
        public double Max => Math.Max(T0, T1);
        public double Mid => (T0 + T1) / 2;
        public double Length => T1 - T0;
    }

    /// <summary>Only a parameter of GetObject's filter here: the stand-in selects whole objects.</summary>
    public struct ComponentIndex { }

    public struct Plane
    {
        public Plane(Plane other) : this() { this = other; }
        /// <summary>Plane through origin with that normal; a Z normal gives world X and Y axes.</summary>
        public Plane(Point3d origin, Vector3d normal) : this()
        {
            Vector3d z = normal; z.Unitize();
            Vector3d x = Math.Abs(z.Z) > 0.999999 ? Vector3d.XAxis : Vector3d.Cross(Vector3d.ZAxis, z);
            x = x - z * (x * z); x.Unitize();
            Origin = origin; XAxis = x; YAxis = Vector3d.Cross(z, x); ZAxis = z;
        }
        /// <summary>X along xDirection; Y is yDirection made perpendicular to it (orthonormalised).</summary>
        public Plane(Point3d origin, Vector3d xDirection, Vector3d yDirection) : this()
        {
            Vector3d x = xDirection; x.Unitize();
            Vector3d y = yDirection - x * (yDirection * x); y.Unitize();
            Origin = origin; XAxis = x; YAxis = y; ZAxis = Vector3d.Cross(x, y);
        }
        public static Plane WorldXY => new Plane { Origin = Point3d.Origin, XAxis = Vector3d.XAxis, YAxis = Vector3d.YAxis, ZAxis = Vector3d.ZAxis };
        public Point3d Origin { get; set; }
        public double OriginX { get => Origin.X; set => Origin = new Point3d(value, Origin.Y, Origin.Z); }
        public Vector3d XAxis { get; internal set; }
        public Vector3d YAxis { get; internal set; }
        public Vector3d ZAxis { get; internal set; }
        public Point3d ClosestPoint(Point3d p) => p - ZAxis * ((p - Origin) * ZAxis);
        public bool Translate(Vector3d delta) { Origin += delta; return true; }
        internal Point3d PointAt(double u, double v, double w = 0) => Origin + XAxis * u + YAxis * v + ZAxis * w;
        /// <summary>Coordinates of p along the plane's axes.</summary>
        internal Point3d ToLocal(Point3d p) { Vector3d d = p - Origin; return new Point3d(d * XAxis, d * YAxis, d * ZAxis); }
        internal bool IsValid => XAxis.Length > 0 && YAxis.Length > 0;
        internal void Transform(Transform xform)
        {
            Vector3d x = xform.Apply(XAxis), y = xform.Apply(YAxis);
            x.Unitize(); y.Unitize();
            Origin = xform.Apply(Origin); XAxis = x; YAxis = y;
            Vector3d z = Vector3d.Cross(x, y); z.Unitize(); ZAxis = z;
        }
    }

    /// <summary>A 4x4 matrix acting on column vectors (points with w = 1). Never changed in place.</summary>
    public struct Transform
    {
        private double[,] m;
        private Transform(double[,] values) { m = values; }
        private double M(int r, int c) => m == null ? 0 : m[r, c];
        public static Transform Identity
        {
            get { var a = new double[4, 4]; for (int i = 0; i < 4; i++) a[i, i] = 1; return new Transform(a); }
        }
        public static Transform Translation(Vector3d motion)
        {
            var t = Identity.m; t[0, 3] = motion.X; t[1, 3] = motion.Y; t[2, 3] = motion.Z;
            return new Transform(t);
        }
        /// <summary>Rotation by angle (radians) about the Z axis through center.</summary>
        public static Transform Rotation(double angleRadians, Point3d center)
        {
            double c = Math.Cos(angleRadians), s = Math.Sin(angleRadians);
            var r = Identity.m; r[0, 0] = c; r[0, 1] = -s; r[1, 0] = s; r[1, 1] = c;
            var v = center - Point3d.Origin;
            return Translation(v) * new Transform(r) * Translation(v * -1);
        }
        /// <summary>Reflection through the plane with that point and normal.</summary>
        public static Transform Mirror(Point3d pointOnMirrorPlane, Vector3d normalToMirrorPlane)
        {
            Vector3d n = normalToMirrorPlane; n.Unitize();
            double[] nv = { n.X, n.Y, n.Z };
            double d = 2 * ((pointOnMirrorPlane - Point3d.Origin) * n);
            var a = Identity.m;
            for (int i = 0; i < 3; i++)
            {
                for (int j = 0; j < 3; j++) a[i, j] -= 2 * nv[i] * nv[j];
                a[i, 3] = d * nv[i];
            }
            return new Transform(a);
        }
        /// <summary>Maps plane a onto plane b (a point at (u,v,w) in a goes to (u,v,w) in b).</summary>
        public static Transform PlaneToPlane(Plane planeFrom, Plane planeTo) => Frame(planeTo) * Inverse(Frame(planeFrom));
        /// <summary>Turns coordinates given in plane0's frame into coordinates in plane1's frame.</summary>
        public static Transform ChangeBasis(Plane plane0, Plane plane1) => Inverse(Frame(plane1)) * Frame(plane0);
        public bool TryGetInverse(out Transform inverseTransform)
        {
            var inv = Inverse(this);
            inverseTransform = inv;
            return inv.m != null;
        }
        public static Transform operator *(Transform a, Transform b)
        {
            var r = new double[4, 4];
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                    for (int k = 0; k < 4; k++) r[i, j] += a.M(i, k) * b.M(k, j);
            return new Transform(r);
        }
        internal Point3d Apply(Point3d p)
        {
            double[] v = new double[4];
            for (int i = 0; i < 4; i++) v[i] = M(i, 0) * p.X + M(i, 1) * p.Y + M(i, 2) * p.Z + M(i, 3);
            double w = v[3] == 0 ? 1 : v[3];
            return new Point3d(v[0] / w, v[1] / w, v[2] / w);
        }
        internal Vector3d Apply(Vector3d p) =>
            new Vector3d(M(0, 0) * p.X + M(0, 1) * p.Y + M(0, 2) * p.Z, M(1, 0) * p.X + M(1, 1) * p.Y + M(1, 2) * p.Z, M(2, 0) * p.X + M(2, 1) * p.Y + M(2, 2) * p.Z);
        private static Transform Frame(Plane p)
        {
            var a = Identity.m;
            Vector3d[] ax = { p.XAxis, p.YAxis, p.ZAxis };
            for (int j = 0; j < 3; j++) { a[0, j] = ax[j].X; a[1, j] = ax[j].Y; a[2, j] = ax[j].Z; }
            a[0, 3] = p.Origin.X; a[1, 3] = p.Origin.Y; a[2, 3] = p.Origin.Z;
            return new Transform(a);
        }
        /// <summary>Gauss-Jordan inverse; a singular matrix gives the zero transform (m null).</summary>
        private static Transform Inverse(Transform t)
        {
            var a = new double[4, 8];
            for (int i = 0; i < 4; i++) { for (int j = 0; j < 4; j++) a[i, j] = t.M(i, j); a[i, i + 4] = 1; }
            for (int c = 0; c < 4; c++)
            {
                int p = c;
                for (int r = c + 1; r < 4; r++) if (Math.Abs(a[r, c]) > Math.Abs(a[p, c])) p = r;
                if (Math.Abs(a[p, c]) < 1e-14) return new Transform(null);
                for (int j = 0; j < 8; j++) { double x = a[c, j]; a[c, j] = a[p, j]; a[p, j] = x; }
                double d = a[c, c];
                for (int j = 0; j < 8; j++) a[c, j] /= d;
                for (int r = 0; r < 4; r++)
                {
                    if (r == c || a[r, c] == 0) continue;
                    double f = a[r, c];
                    for (int j = 0; j < 8; j++) a[r, j] -= f * a[c, j];
                }
            }
            var res = new double[4, 4];
            for (int i = 0; i < 4; i++) for (int j = 0; j < 4; j++) res[i, j] = a[i, j + 4];
            return new Transform(res);
        }
    }

    public struct BoundingBox
    {
        public BoundingBox(Point3d min, Point3d max) { Min = min; Max = max; }
        internal BoundingBox(IEnumerable<Point3d> points) : this()
        {
            var l = points.ToList();
            Min = l.Count == 0 ? Point3d.Unset : new Point3d(l.Min(p => p.X), l.Min(p => p.Y), l.Min(p => p.Z));
            Max = l.Count == 0 ? Point3d.Unset : new Point3d(l.Max(p => p.X), l.Max(p => p.Y), l.Max(p => p.Z));
        }
        public Point3d Min { get; set; }
        public Point3d Max { get; set; }
    }

    public struct Box
    {
        public Box(Plane basePlane, Interval xSize, Interval ySize, Interval zSize) { Plane = basePlane; X = xSize; Y = ySize; Z = zSize; }
        public Plane Plane { get; private set; }
        public Interval X { get; }
        public Interval Y { get; }
        public Interval Z { get; }
        public bool IsValid => Plane.IsValid && X.T0 <= X.T1 && Y.T0 <= Y.T1 && Z.T0 <= Z.T1;
        /// <summary>Eight corners: 0 to 3 the bottom face in order round it, 4 to 7 the top face above them.</summary>
        public Point3d[] GetCorners()
        {
            var c = new Point3d[8];
            for (int k = 0; k < 2; k++)
            {
                double w = k == 0 ? Z.T0 : Z.T1;
                c[4 * k] = Plane.PointAt(X.T0, Y.T0, w);
                c[4 * k + 1] = Plane.PointAt(X.T1, Y.T0, w);
                c[4 * k + 2] = Plane.PointAt(X.T1, Y.T1, w);
                c[4 * k + 3] = Plane.PointAt(X.T0, Y.T1, w);
            }
            return c;
        }
        /// <summary>Moves the box's plane; its intervals stay.</summary>
        public bool Transform(Transform xform) { var p = Plane; p.Transform(xform); Plane = p; return true; }
    }

    public struct Line
    {
        public Line(Point3d from, Point3d to) { From = from; To = to; }
        /// <summary>
        /// From and To are read-only in this stub, unlike RhinoCommon's Line, where both ends can
        /// be assigned after construction.
        /// </summary>
        public Point3d From { get; }
        public Point3d To { get; }
    }

    public struct Circle
    {
        /// <summary>
        /// This stub keeps only the centre and radius. RhinoCommon's Circle built from a centre and
        /// radius lies in a plane parallel to world XY and exposes that Plane.
        /// </summary>
        public Circle(Point3d center, double radius) { Center = center; Radius = radius; }
        public Point3d Center { get; }
        public double Radius { get; }
    }

    public struct Rectangle3d
    {
        private readonly Plane plane;
        private readonly Interval x, y;
        public Rectangle3d(Plane plane, Interval xSize, Interval ySize) { this.plane = plane; x = xSize; y = ySize; }
        /// <summary>Closed: five points, the first repeated at the end.</summary>
        public Polyline ToPolyline() => new Polyline(new[] {
            plane.PointAt(x.T0, y.T0), plane.PointAt(x.T1, y.T0), plane.PointAt(x.T1, y.T1), plane.PointAt(x.T0, y.T1), plane.PointAt(x.T0, y.T0) });
    }

    public class Polyline : Rhino.Collections.Point3dList
    {
        public Polyline(IEnumerable<Point3d> points) : base(points) { }
        public PolylineCurve ToPolylineCurve() => new PolylineCurve(this);
    }
}

namespace Rhino.Collections
{
    public class Point3dList : List<Rhino.Geometry.Point3d>
    {
        public Point3dList(IEnumerable<Rhino.Geometry.Point3d> points) : base(points) { }
        /// <summary>Index of the nearest point, -1 for an empty list.</summary>
        public int ClosestIndex(Rhino.Geometry.Point3d testPoint)
        {
            int best = -1;
            for (int i = 0; i < Count; i++)
                if (best < 0 || this[i].DistanceTo(testPoint) < this[best].DistanceTo(testPoint)) best = i;
            return best;
        }
    }
}
