// Stand-in for the Rhino host (not vendor code): meshes, breps made of planar polygon faces and
// block instance geometry, written from the callers in 003 and 006.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry.Collections;

namespace Rhino.Geometry
{
    public class Mesh : GeometryBase
    {
        public Mesh() { Vertices = new MeshVertexList(); Faces = new MeshFaceList(); }
        public MeshVertexList Vertices { get; private set; }
        public MeshFaceList Faces { get; private set; }
        public override ObjectType ObjectType => ObjectType.Mesh;
        public override bool HasBrepForm => true;
        protected override void CopyFrom()
        {
            var v = new MeshVertexList(); v.Points.AddRange(Vertices.Points); Vertices = v;
            var f = new MeshFaceList(); f.Items.AddRange(Faces.Items); Faces = f;
        }
        public override bool Transform(Transform xform)
        {
            for (int i = 0; i < Vertices.Points.Count; i++) Vertices.Points[i] = xform.Apply(Vertices.Points[i]);
            return true;
        }
        internal override IEnumerable<Point3d> SpanPoints() => Vertices.Points;
    }

    /// <summary>Planar polygon faces; solid when every edge is shared by exactly two faces.</summary>
    public class Brep : GeometryBase
    {
        private List<List<Point3d>> faces;
        private Brep(List<List<Point3d>> faces, bool isSolid) { this.faces = faces; IsSolid = isSolid; }
        public override ObjectType ObjectType => ObjectType.Brep;
        public override bool HasBrepForm => true;
        public bool IsSolid { get; }
        public bool IsValid => faces.Count > 0 && faces.All(f => f.Count >= 3);
        protected override void CopyFrom() { faces = faces.Select(f => new List<Point3d>(f)).ToList(); }
        public override bool Transform(Transform xform) { faces = faces.Select(f => f.Select(xform.Apply).ToList()).ToList(); return true; }
        internal override IEnumerable<Point3d> SpanPoints() => faces.SelectMany(f => f);
        /// <summary>Sum of the faces' areas.</summary>
        public double GetArea() => faces.Sum(f => Normal(f).Length / 2);

        /// <summary>Newell normal; its length is twice the polygon's area.</summary>
        private static Vector3d Normal(List<Point3d> f)
        {
            var n = new Vector3d();
            for (int i = 0; i < f.Count; i++)
            {
                Point3d a = f[i], b = f[(i + 1) % f.Count];
                n += new Vector3d((a.Y - b.Y) * (a.Z + b.Z), (a.Z - b.Z) * (a.X + b.X), (a.X - b.X) * (a.Y + b.Y));
            }
            return n;
        }

        /// <summary>One face bounded by a closed planar curve; Nothing when it is open or not planar within tolerance.</summary>
        public static Brep[] CreatePlanarBreps(Curve inputLoop, double tolerance)
        {
            if (inputLoop == null || !inputLoop.IsClosed) return null;
            var f = inputLoop.Pts.Take(inputLoop.Pts.Count - 1).ToList();
            var n = Normal(f);
            if (!n.Unitize() || f.Any(p => Math.Abs((p - f[0]) * n) > tolerance)) return null;
            return new[] { new Brep(new List<List<Point3d>> { f }, false) };
        }

        public static Brep CreateFromMesh(Mesh mesh, bool trimmedTriangles)
        {
            var v = mesh.Vertices.Points;
            var faces = mesh.Faces.Items.Select(f => f.Select(i => v[i]).ToList()).ToList();
            var edges = new Dictionary<Tuple<int, int>, int>();
            foreach (var f in mesh.Faces.Items)
                for (int i = 0; i < f.Length; i++)
                {
                    var k = Tuple.Create(Math.Min(f[i], f[(i + 1) % f.Length]), Math.Max(f[i], f[(i + 1) % f.Length]));
                    edges[k] = edges.TryGetValue(k, out int c) ? c + 1 : 1;
                }
            return new Brep(faces, edges.Count > 0 && edges.Values.All(c => c == 2));
        }

        /// <summary>A Brep is copied and a Mesh converted; anything else gives Nothing.</summary>
        public static Brep TryConvertBrep(GeometryBase geometry)
        {
            if (geometry is Brep b) return (Brep)b.Duplicate();
            return geometry is Mesh m ? CreateFromMesh(m, false) : null;
        }
    }

    /// <summary>A block instance: its definition's id and the transform that places it.</summary>
    public class InstanceReferenceGeometry : GeometryBase
    {
        public InstanceReferenceGeometry(Guid instanceDefinitionId, Transform transform) { ParentIdefId = instanceDefinitionId; Xform = transform; }
        public Guid ParentIdefId { get; }
        public Transform Xform { get; private set; }
        public override ObjectType ObjectType => ObjectType.InstanceReference;
        public override bool Transform(Transform xform) { Xform = xform * Xform; return true; }
        /// <summary>The insertion point; the definition's objects are the document's to place.</summary>
        internal override IEnumerable<Point3d> SpanPoints() { yield return Xform.Apply(Point3d.Origin); }
    }
}

namespace Rhino.Geometry.Collections
{
    public class MeshVertexList
    {
        internal readonly List<Point3d> Points = new List<Point3d>();
        public int Add(double x, double y, double z) { Points.Add(new Point3d(x, y, z)); return Points.Count - 1; }
    }

    public class MeshFaceList
    {
        internal readonly List<int[]> Items = new List<int[]>();
        public int AddFace(int vertex1, int vertex2, int vertex3) { Items.Add(new[] { vertex1, vertex2, vertex3 }); return Items.Count - 1; }
    }
}
