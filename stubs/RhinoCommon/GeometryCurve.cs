// Stand-in for the Rhino host (not vendor code): geometry base and curves, written from the
// callers in 003 and 006. Every curve is a straight-segment polyline: each vertex carries its
// parameter, and a point between two vertices is interpolated linearly in both.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
    public abstract class GeometryBase
    {
        private NameValueCollection userStrings = new NameValueCollection();
        public abstract ObjectType ObjectType { get; }
        public virtual bool HasBrepForm => false;
        public string GetUserString(string key) => userStrings[key];
        public bool SetUserString(string key, string value) { userStrings[key] = value; return true; }
        /// <summary>A copy; enumerating it yields the keys.</summary>
        public NameValueCollection GetUserStrings() => new NameValueCollection(userStrings);
        public abstract bool Transform(Transform xform);
        public bool Translate(Vector3d translationVector) => Transform(Rhino.Geometry.Transform.Translation(translationVector));
        public GeometryBase Duplicate()
        {
            var copy = (GeometryBase)MemberwiseClone();
            copy.userStrings = new NameValueCollection(userStrings);
            copy.CopyFrom();
            return copy;
        }
        /// <summary>Lets a copy drop the lists it shares with its original.</summary>
        protected virtual void CopyFrom() { }
        /// <summary>World points that span the geometry (curve vertices, text box corners, mesh vertices).</summary>
        internal abstract IEnumerable<Point3d> SpanPoints();
        public BoundingBox GetBoundingBox(bool accurate) => new BoundingBox(SpanPoints());
        /// <summary>The smallest box aligned with plane that holds the geometry.</summary>
        public bool GetBoundingBox(Plane plane, out Box worldBox)
        {
            var local = SpanPoints().Select(plane.ToLocal).ToList();
            worldBox = new Box();
            if (local.Count == 0) return false;
            worldBox = new Box(plane, new Interval(local.Min(p => p.X), local.Max(p => p.X)),
                new Interval(local.Min(p => p.Y), local.Max(p => p.Y)), new Interval(local.Min(p => p.Z), local.Max(p => p.Z)));
            return true;
        }
    }

    public class Point : GeometryBase
    {
        private Point3d Location;
        public Point(Point3d location) { Location = location; }
        public override ObjectType ObjectType => ObjectType.Point;
        public override bool Transform(Transform xform) { Location = xform.Apply(Location); return true; }
        internal override IEnumerable<Point3d> SpanPoints() { yield return Location; }
    }

    public enum BlendContinuity { Position }
    public enum PointContainment { Unset, Inside, Outside, Coincident }

    public class Curve : GeometryBase
    {
        internal List<Point3d> Pts;
        internal List<double> Pars;

        internal Curve(IEnumerable<Point3d> points, IEnumerable<double> parameters)
        {
            Pts = points.ToList();
            Pars = parameters?.ToList() ?? Enumerable.Range(0, Pts.Count).Select(i => (double)i).ToList();
        }
        protected override void CopyFrom() { Pts = new List<Point3d>(Pts); Pars = new List<double>(Pars); }
        /// <summary>A curve of the same kind through other vertices.</summary>
        internal virtual Curve Make(List<Point3d> points, List<double> parameters) => new PolylineCurve(points, parameters);

        public override ObjectType ObjectType => ObjectType.Curve;
        public Interval Domain => new Interval(Pars[0], Pars[Pars.Count - 1]);
        public Point3d PointAtStart => Pts[0];
        public Point3d PointAtEnd => Pts[Pts.Count - 1];
        public Vector3d TangentAtStart => TangentAt(Pars[0]);
        public Vector3d TangentAtEnd => TangentAt(Pars[Pars.Count - 1]);
        public bool IsClosed => Pts.Count > 2 && PointAtStart.DistanceTo(PointAtEnd) <= 1e-12;
        public double GetLength() { double l = 0; for (int i = 1; i < Pts.Count; i++) l += Pts[i].DistanceTo(Pts[i - 1]); return l; }
        public Curve DuplicateCurve() => (Curve)Duplicate();
        public override bool Transform(Transform xform) { Pts = Pts.Select(xform.Apply).ToList(); return true; }
        internal override IEnumerable<Point3d> SpanPoints() => Pts;

        private int Segment(double t)
        {
            int i = 0;
            while (i < Pars.Count - 2 && t > Pars[i + 1]) i++;
            return i;
        }
        private double Fraction(int i, double t) => Pars[i + 1] == Pars[i] ? 0 : (t - Pars[i]) / (Pars[i + 1] - Pars[i]);
        /// <summary>Outside the domain the end segment is extended.</summary>
        public Point3d PointAt(double t)
        {
            int i = Segment(t);
            return Pts[i] + (Pts[i + 1] - Pts[i]) * Fraction(i, t);
        }
        /// <summary>Unit direction of the segment holding t (at a vertex, the segment before it).</summary>
        public Vector3d TangentAt(double t)
        {
            var d = Pts[Segment(t) + 1] - Pts[Segment(t)];
            d.Unitize();
            return d;
        }
        /// <summary>The point at that fraction of the curve's length.</summary>
        public Point3d PointAtNormalizedLength(double length) => PointAt(ParameterAtLength(length * GetLength()));
        private double ParameterAtLength(double s)
        {
            for (int i = 0; i < Pts.Count - 1; i++)
            {
                double l = Pts[i].DistanceTo(Pts[i + 1]);
                if (s <= l || i == Pts.Count - 2) return Pars[i] + (l == 0 ? 0 : Math.Min(1, Math.Max(0, s / l))) * (Pars[i + 1] - Pars[i]);
                s -= l;
            }
            return Pars[0];
        }

        public bool ClosestPoint(Point3d testPoint, out double t) => ClosestPoint(testPoint, out t, 0);
        /// <summary>t is always the closest parameter; the result is False when that point lies farther than a positive maximumDistance.</summary>
        public bool ClosestPoint(Point3d testPoint, out double t, double maximumDistance)
        {
            double best = double.MaxValue; t = Pars[0];
            for (int i = 0; i < Pts.Count - 1; i++)
            {
                double f = SegmentClosest(Pts[i], Pts[i + 1], testPoint);
                double d = (Pts[i] + (Pts[i + 1] - Pts[i]) * f).DistanceTo(testPoint);
                if (d < best) { best = d; t = Pars[i] + f * (Pars[i + 1] - Pars[i]); }
            }
            return maximumDistance <= 0 || best <= maximumDistance;
        }
        internal static double SegmentClosest(Point3d a, Point3d b, Point3d p)
        {
            var ab = b - a; double l2 = ab * ab;
            return l2 == 0 ? 0 : Math.Max(0, Math.Min(1, (p - a) * ab / l2));
        }

        /// <summary>
        /// Open curve: n inner parameters give n+1 pieces. Closed curve: n pieces running round
        /// from one parameter to the next. Parameters outside or at the ends of an open curve are
        /// dropped; with none left the curve comes back whole.
        /// </summary>
        public Curve[] Split(IEnumerable<double> t)
        {
            var d = Domain; double eps = 1e-12 * Math.Max(1, Math.Abs(d.Length));
            var cuts = t.Where(x => x >= d.T0 - eps && x <= d.T1 + eps).Select(x => Math.Max(d.T0, Math.Min(d.T1, x))).OrderBy(x => x).ToList();
            if (IsClosed && cuts.Count > 0 && cuts.Last() >= d.T1 - eps) { cuts.RemoveAt(cuts.Count - 1); if (cuts.Count == 0 || cuts[0] > d.T0 + eps) cuts.Insert(0, d.T0); }
            if (!IsClosed) cuts = cuts.Where(x => x > d.T0 + eps && x < d.T1 - eps).ToList();
            cuts = cuts.Where((x, i) => i == 0 || x - cuts[i - 1] > eps).ToList();
            if (cuts.Count == 0) return new[] { DuplicateCurve() };
            var pieces = new List<Curve>();
            if (!IsClosed)
            {
                var bounds = new List<double> { d.T0 }; bounds.AddRange(cuts); bounds.Add(d.T1);
                for (int i = 0; i < bounds.Count - 1; i++) pieces.Add(Piece(bounds[i], bounds[i + 1]));
                return pieces.ToArray();
            }
            for (int i = 0; i < cuts.Count; i++)
            {
                if (i < cuts.Count - 1) { pieces.Add(Piece(cuts[i], cuts[i + 1])); continue; }
                // Last piece wraps round the seam: cut..end then start..first cut, its parameters carried on past the end.
                var a = Piece(cuts[i], d.T1); var b = Piece(d.T0, cuts[0]);
                if (b.GetLength() == 0) { pieces.Add(a); continue; }
                if (a.GetLength() == 0) { pieces.Add(b); continue; }
                var pts = new List<Point3d>(a.Pts); pts.AddRange(b.Pts.Skip(1));
                var ps = new List<double>(a.Pars); ps.AddRange(b.Pars.Skip(1).Select(x => x + d.Length));
                pieces.Add(Make(pts, ps));
            }
            return pieces.ToArray();
        }
        private Curve Piece(double t0, double t1)
        {
            var pts = new List<Point3d> { PointAt(t0) }; var ps = new List<double> { t0 };
            for (int i = 0; i < Pars.Count; i++) if (Pars[i] > t0 && Pars[i] < t1) { pts.Add(Pts[i]); ps.Add(Pars[i]); }
            pts.Add(PointAt(t1)); ps.Add(t1);
            return Make(pts, ps);
        }

        /// <summary>Its straight segments as new LineCurves.</summary>
        public Curve[] DuplicateSegments()
        {
            var r = new List<Curve>();
            for (int i = 0; i < Pts.Count - 1; i++) r.Add(new LineCurve(Pts[i], Pts[i + 1]));
            return r.ToArray();
        }

        /// <summary>
        /// Closed curve only: Coincident within tolerance of it, otherwise Inside or Outside
        /// (even-odd rule) in plane's coordinates. An open curve gives Unset.
        /// </summary>
        public PointContainment Contains(Point3d testPoint, Plane plane, double tolerance)
        {
            if (!IsClosed) return PointContainment.Unset;
            ClosestPoint(testPoint, out double t);
            var q = plane.ToLocal(testPoint);
            if (plane.ToLocal(PointAt(t)).DistanceTo(new Point3d(q.X, q.Y, plane.ToLocal(PointAt(t)).Z)) <= tolerance) return PointContainment.Coincident;
            var l = Pts.Select(plane.ToLocal).ToList();
            bool inside = false;
            for (int i = 0, j = l.Count - 2; i < l.Count - 1; j = i++)
                if ((l[i].Y > q.Y) != (l[j].Y > q.Y) && q.X < (l[j].X - l[i].X) * (q.Y - l[i].Y) / (l[j].Y - l[i].Y) + l[i].X) inside = !inside;
            return inside ? PointContainment.Inside : PointContainment.Outside;
        }

        /// <summary>The straight segment from curveA's end to curveB's start.</summary>
        public static Curve CreateBlendCurve(Curve curveA, Curve curveB, BlendContinuity continuity) => new LineCurve(curveA.PointAtEnd, curveB.PointAtStart);

        /// <summary>Without a tolerance, ends must meet within 0.001 (the stand-in document's default).</summary>
        public static Curve[] JoinCurves(IEnumerable<Curve> inputCurves) => JoinCurves(inputCurves, 0.001, false);
        public static Curve[] JoinCurves(IEnumerable<Curve> inputCurves, double joinTolerance) => JoinCurves(inputCurves, joinTolerance, false);
        /// <summary>
        /// Chains curves whose ends meet within joinTolerance (reversing pieces unless
        /// preserveDirection); a chain of two or more that comes back to its start is closed.
        /// </summary>
        public static Curve[] JoinCurves(IEnumerable<Curve> inputCurves, double joinTolerance, bool preserveDirection)
        {
            var left = inputCurves.Where(c => c != null).ToList();
            var result = new List<Curve>();
            while (left.Count > 0)
            {
                var first = left[0]; left.RemoveAt(0);
                var pts = new List<Point3d>(first.Pts);
                int count = 1;
                if (!first.IsClosed)
                {
                    for (bool grown = true; grown;)
                    {
                        grown = false;
                        foreach (var c in left)
                        {
                            List<Point3d> add = null; bool atEnd = true;
                            if (c.PointAtStart.DistanceTo(pts.Last()) <= joinTolerance) add = c.Pts;
                            else if (c.PointAtEnd.DistanceTo(pts[0]) <= joinTolerance) { add = c.Pts; atEnd = false; }
                            else if (!preserveDirection && c.PointAtEnd.DistanceTo(pts.Last()) <= joinTolerance) add = Enumerable.Reverse(c.Pts).ToList();
                            else if (!preserveDirection && c.PointAtStart.DistanceTo(pts[0]) <= joinTolerance) { add = Enumerable.Reverse(c.Pts).ToList(); atEnd = false; }
                            if (add == null || c.IsClosed) continue;
                            if (atEnd) pts.AddRange(add.Skip(1)); else pts.InsertRange(0, add.Take(add.Count - 1));
                            left.Remove(c); count++; grown = true;
                            break;
                        }
                        if (count > 1 && pts[0].DistanceTo(pts.Last()) <= joinTolerance) { pts[pts.Count - 1] = pts[0]; break; }
                    }
                }
                if (count == 1) { result.Add(first.DuplicateCurve()); continue; }
                pts = pts.Where((p, i) => i == 0 || p.DistanceTo(pts[i - 1]) > 0).ToList();
                result.Add(pts.Count == 2 ? (Curve)new LineCurve(pts[0], pts[1]) : new PolylineCurve(pts));
            }
            return result.ToArray();
        }
    }

    /// <summary>A straight line; its domain runs from 0 to its length.</summary>
    public class LineCurve : Curve
    {
        public LineCurve(Point3d from, Point3d to) : base(new[] { from, to }, new[] { 0, from.DistanceTo(to) }) { }
        internal LineCurve(List<Point3d> points, List<double> parameters) : base(points, parameters) { }
        internal override Curve Make(List<Point3d> points, List<double> parameters) =>
            points.Count == 2 ? new LineCurve(points, parameters) : base.Make(points, parameters);
    }

    /// <summary>Straight segments through the points; vertex i sits at parameter i.</summary>
    public class PolylineCurve : Curve
    {
        public PolylineCurve(IEnumerable<Point3d> points) : base(points, null) { }
        internal PolylineCurve(List<Point3d> points, List<double> parameters) : base(points, parameters) { }
    }
}

namespace Rhino.Geometry.Intersect
{
    public class IntersectionEvent
    {
        public bool IsPoint { get; internal set; }
        public bool IsOverlap => !IsPoint;
        public Point3d PointA { get; internal set; }
        public Point3d PointB { get; internal set; }
        public double ParameterA { get; internal set; }
        public double ParameterB { get; internal set; }
        internal Interval OverlapA, OverlapB;
        internal int SegA, SegB;
    }

    public class CurveIntersections : IEnumerable<IntersectionEvent>
    {
        private readonly List<IntersectionEvent> events;
        internal CurveIntersections(List<IntersectionEvent> e) { events = e; }
        public int Count => events.Count;
        public IntersectionEvent this[int index] => events[index];
        public IEnumerator<IntersectionEvent> GetEnumerator() => events.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => events.GetEnumerator();
    }

    public static class Intersection
    {
        /// <summary>
        /// Segment against segment in 3D. Where two segments come within tolerance: a point event;
        /// where parallel segments run together longer than overlapTolerance: an overlap event
        /// (consecutive ones merged). A hit at a vertex shared by two segments counts once, and a
        /// point inside an overlap is not reported again.
        /// </summary>
        public static CurveIntersections CurveCurve(Curve curveA, Curve curveB, double tolerance, double overlapTolerance)
        {
            var points = new List<IntersectionEvent>(); var overlaps = new List<IntersectionEvent>();
            var a = curveA.Pts; var b = curveB.Pts; var pa = curveA.Pars; var pb = curveB.Pars;
            for (int i = 0; i < a.Count - 1; i++)
                for (int j = 0; j < b.Count - 1; j++)
                {
                    var e = SegSeg(a[i], a[i + 1], b[j], b[j + 1], tolerance, overlapTolerance);
                    if (e == null) continue;
                    e.SegA = i; e.SegB = j;
                    Func<double, double> ta = f => pa[i] + f * (pa[i + 1] - pa[i]), tb = f => pb[j] + f * (pb[j + 1] - pb[j]);
                    e.ParameterA = ta(e.ParameterA); e.ParameterB = tb(e.ParameterB);
                    if (e.IsPoint) { points.Add(e); continue; }
                    e.OverlapA = new Interval(ta(e.OverlapA.T0), ta(e.OverlapA.T1)); e.OverlapB = new Interval(tb(e.OverlapB.T0), tb(e.OverlapB.T1));
                    var last = overlaps.FirstOrDefault(o => Touch(o.OverlapA, e.OverlapA) && Touch(o.OverlapB, e.OverlapB));
                    if (last != null) { last.OverlapA = Union(last.OverlapA, e.OverlapA); last.OverlapB = Union(last.OverlapB, e.OverlapB); }
                    else overlaps.Add(e);
                }
            var kept = new List<IntersectionEvent>();
            foreach (var e in points)
            {
                if (overlaps.Any(o => e.ParameterA >= o.OverlapA.Min - 1e-9 && e.ParameterA <= o.OverlapA.Max + 1e-9)) continue;
                if (kept.Any(k => Near(k.SegA, e.SegA, a.Count - 1, curveA.IsClosed) && Near(k.SegB, e.SegB, b.Count - 1, curveB.IsClosed) && k.PointA.DistanceTo(e.PointA) <= tolerance && k.PointB.DistanceTo(e.PointB) <= tolerance)) continue;
                kept.Add(e);
            }
            kept.AddRange(overlaps);
            return new CurveIntersections(kept);
        }

        private static bool Touch(Interval x, Interval y) => new[] { x.T0 - y.T0, x.T0 - y.T1, x.T1 - y.T0, x.T1 - y.T1 }.Min(Math.Abs) < 1e-9;
        private static Interval Union(Interval x, Interval y) => new Interval(Math.Min(x.Min, y.Min), Math.Max(x.Max, y.Max));
        /// <summary>Same or consecutive segments (the last and first of a closed curve are consecutive).</summary>
        private static bool Near(int i, int j, int segments, bool closed) => Math.Abs(i - j) <= 1 || (closed && Math.Abs(i - j) == segments - 1);

        /// <summary>Parameters in the result are segment fractions (0..1); the caller maps them.</summary>
        private static IntersectionEvent SegSeg(Point3d p0, Point3d p1, Point3d q0, Point3d q1, double tol, double overlapTol)
        {
            Vector3d u = p1 - p0, v = q1 - q0, w = p0 - q0;
            double a = u * u, b = u * v, c = v * v, d = u * w, e = v * w, den = a * c - b * b;
            bool parallel = a == 0 || c == 0 || den <= 1e-12 * a * c;
            if (parallel && a > 0 && c > 0)
            {
                // Distance between the two lines, then the shared run along A.
                double s0 = (q0 - p0) * u / a, s1 = (q1 - p0) * u / a;
                if ((p0 + u * s0).DistanceTo(q0) > tol) return null;
                double lo = Math.Max(0, Math.Min(s0, s1)), hi = Math.Min(1, Math.Max(s0, s1));
                double lenTol = tol / Math.Sqrt(a);
                if (hi < lo - lenTol) return null;
                Func<double, double> onB = s => (p0 + u * s - q0) * v / c;
                if ((hi - lo) * Math.Sqrt(a) > overlapTol)
                    return new IntersectionEvent { IsPoint = false, PointA = p0 + u * lo, PointB = q0 + v * onB(lo), ParameterA = lo, ParameterB = onB(lo), OverlapA = new Interval(lo, hi), OverlapB = new Interval(onB(lo), onB(hi)) };
                double m = Math.Max(0, Math.Min(1, (lo + hi) / 2)), n = Math.Max(0, Math.Min(1, onB(m)));
                return new IntersectionEvent { IsPoint = true, PointA = p0 + u * m, PointB = q0 + v * n, ParameterA = m, ParameterB = n };
            }
            double sc, tc;
            if (a == 0 && c == 0) { sc = 0; tc = 0; }
            else if (a == 0) { sc = 0; tc = Math.Max(0, Math.Min(1, e / c)); }
            else if (c == 0) { tc = 0; sc = Math.Max(0, Math.Min(1, -d / a)); }
            else
            {
                sc = Math.Max(0, Math.Min(1, (b * e - c * d) / den));
                tc = (b * sc + e) / c;
                if (tc < 0 || tc > 1) { tc = Math.Max(0, Math.Min(1, tc)); sc = Math.Max(0, Math.Min(1, (b * tc - d) / a)); }
            }
            Point3d pa = p0 + u * sc, pb = q0 + v * tc;
            if (pa.DistanceTo(pb) > tol) return null;
            return new IntersectionEvent { IsPoint = true, PointA = pa, PointB = pb, ParameterA = sc, ParameterB = tc };
        }
    }
}
