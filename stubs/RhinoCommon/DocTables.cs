// A stand-in for the Rhino host (see README.md): the document's tables, held in memory.
// Objects added take copies of their geometry and attributes, as the host does.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.Display;
using Rhino.Geometry;

namespace Rhino.DocObjects.Tables
{
    public class ObjectTable : IEnumerable<RhinoObject>
    {
        readonly RhinoDoc doc;
        readonly List<RhinoObject> objects = new List<RhinoObject>();
        internal ObjectTable(RhinoDoc doc) { this.doc = doc; }

        public IEnumerator<RhinoObject> GetEnumerator() => objects.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        /// <summary>Adds a copy of the geometry with a copy of the attributes (default ones when null); returns the new id.</summary>
        public Guid Add(GeometryBase geometry, ObjectAttributes attributes = null)
        {
            if (geometry == null) return Guid.Empty;
            var o = RhinoObject.Make(doc, geometry.Duplicate(), (attributes ?? doc.CreateDefaultAttributes()).Duplicate(), Guid.NewGuid());
            objects.Add(o);
            return o.Id;
        }

        public Guid AddCurve(Curve curve, ObjectAttributes attributes = null) => Add(curve, attributes);

        /// <summary>A text of that height and font in the plane; BottomLeft (the only justification) is the style's default Left/Bottom.</summary>
        public Guid AddText(string text, Plane plane, double height, string fontName, bool bold, bool italic, TextJustification justification) =>
            Add(TextEntity.Create(text, plane, new DimensionStyle { TextHeight = height, Font = new Font(fontName) }, false, 0, 0));

        /// <summary>An instance of the definition at that index placed by xform; Guid.Empty for an unknown index.</summary>
        public Guid AddInstanceObject(int instanceDefinitionIndex, Transform instanceXform, ObjectAttributes attributes)
        {
            var def = doc.InstanceDefinitions.FindIndex(instanceDefinitionIndex);
            return def == null ? Guid.Empty : Add(new InstanceReferenceGeometry(def.Id, instanceXform), attributes);
        }

        /// <summary>A model object or a block definition's object with that id, or null.</summary>
        public RhinoObject Find(Guid objectId) =>
            objects.Concat(doc.InstanceDefinitions.All.SelectMany(d => d.Objects)).FirstOrDefault(o => o.Id == objectId);

        public RhinoObject[] FindByLayer(Layer layer) => objects.Where(o => o.Attributes.LayerIndex == layer.Index).ToArray();

        public RhinoObject[] FindByObjectType(ObjectType filter) => objects.Where(o => (o.ObjectType & filter) != 0).ToArray();

        /// <summary>
        /// Objects of the filter's type whose geometry, seen in world XY, lies inside or crosses the
        /// closed region (inside = true), or neither (inside = false). Curves are judged by their
        /// segments, other geometry by its bounding box.
        /// </summary>
        public RhinoObject[] FindByCrossingWindowRegion(RhinoViewport viewport, IEnumerable<Point3d> region, bool inside, ObjectType filter)
        {
            var r = region.ToList();
            if (r.Count > 1 && r[0] == r[r.Count - 1]) r.RemoveAt(r.Count - 1);
            return objects.Where(o => (o.ObjectType & filter) != 0 && Touches(Outline(o.Geometry), r) == inside).ToArray();
        }

        static List<Point3d> Outline(GeometryBase g)
        {
            if (g is Curve c)
            {
                var pts = new List<Point3d> { c.PointAtStart };
                foreach (Curve s in c.DuplicateSegments()) pts.Add(s.PointAtEnd);
                return pts;
            }
            BoundingBox b = g.GetBoundingBox(true);
            return new List<Point3d> { b.Min, new Point3d(b.Max.X, b.Min.Y, 0), b.Max, new Point3d(b.Min.X, b.Max.Y, 0), b.Min };
        }

        /// <summary>True when a vertex of the path is inside the polygon or a path segment crosses one of its edges (XY).</summary>
        static bool Touches(List<Point3d> path, List<Point3d> poly)
        {
            foreach (Point3d p in path)
            {
                bool inPoly = false;
                for (int i = 0, j = poly.Count - 1; i < poly.Count; j = i++)
                    if ((poly[i].Y > p.Y) != (poly[j].Y > p.Y) &&
                        p.X < (poly[j].X - poly[i].X) * (p.Y - poly[i].Y) / (poly[j].Y - poly[i].Y) + poly[i].X) inPoly = !inPoly;
                if (inPoly) return true;
            }
            for (int k = 1; k < path.Count; k++)
                for (int i = 0, j = poly.Count - 1; i < poly.Count; j = i++)
                    if (Side(path[k - 1], path[k], poly[i]) * Side(path[k - 1], path[k], poly[j]) <= 0 &&
                        Side(poly[i], poly[j], path[k - 1]) * Side(poly[i], poly[j], path[k]) <= 0) return true;
            return false;
        }

        static double Side(Point3d a, Point3d b, Point3d p) => Math.Sign((b.X - a.X) * (p.Y - a.Y) - (b.Y - a.Y) * (p.X - a.X));
    }

    public class LayerTable : IEnumerable<Layer>
    {
        readonly RhinoDoc doc;
        readonly List<Layer> layers = new List<Layer>();
        internal LayerTable(RhinoDoc doc) { this.doc = doc; Add(new Layer { Name = "Default" }); }

        public IEnumerator<Layer> GetEnumerator() => layers.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public int Count => layers.Count;
        public Layer this[int index] => layers[index];

        /// <summary>Layer 0 ("Default"): nothing changes the current layer.</summary>
        public Layer CurrentLayer => layers[0];

        /// <summary>Adds a copy (name, colour, parent); returns its index, or -1 when the name is empty or taken under that parent.</summary>
        public int Add(Layer layer)
        {
            if (!layer.HasName || layers.Any(l => l.ParentLayerId == layer.ParentLayerId && string.Equals(l.Name, layer.Name, StringComparison.OrdinalIgnoreCase))) return -1;
            layers.Add(new Layer { Name = layer.Name, Color = layer.Color, ParentLayerId = layer.ParentLayerId, Doc = doc, Index = layers.Count, Id = Guid.NewGuid() });
            return layers.Count - 1;
        }

        public Layer FindId(Guid layerId) => layers.FirstOrDefault(l => l.Id == layerId);
        public Layer FindIndex(int index) => index >= 0 && index < layers.Count ? layers[index] : null;

        /// <summary>The index of the layer whose full path ("Parent::Child") is layerPath, else notFoundReturnValue.</summary>
        public int FindByFullPath(string layerPath, int notFoundReturnValue) =>
            layers.FirstOrDefault(l => string.Equals(l.FullPath, layerPath, StringComparison.OrdinalIgnoreCase))?.Index ?? notFoundReturnValue;
    }

    public class InstanceDefinitionTable : IEnumerable<InstanceDefinition>
    {
        readonly RhinoDoc doc;
        internal readonly List<InstanceDefinition> All = new List<InstanceDefinition>();
        internal InstanceDefinitionTable(RhinoDoc doc) { this.doc = doc; }

        public IEnumerator<InstanceDefinition> GetEnumerator() => All.Where(d => !d.IsDeleted).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        /// <summary>
        /// A definition of copies of the geometry, moved so basePoint is its origin; returns its index,
        /// or -1 when the name is empty or taken.
        /// </summary>
        public int Add(string name, string description, Point3d basePoint, IEnumerable<GeometryBase> geometry, IEnumerable<ObjectAttributes> attributes = null)
        {
            if (string.IsNullOrEmpty(name) || Find(name) != null) return -1;
            var def = new InstanceDefinition { Doc = doc, Index = All.Count, Id = Guid.NewGuid(), Name = name, Description = description };
            All.Add(def);
            SetGeometry(def, geometry, attributes, Point3d.Origin - basePoint);
            return def.Index;
        }

        void SetGeometry(InstanceDefinition def, IEnumerable<GeometryBase> geometry, IEnumerable<ObjectAttributes> attributes, Vector3d move)
        {
            var attrs = attributes?.ToList();
            def.Objects = geometry.Select((g, i) =>
            {
                GeometryBase copy = g.Duplicate();
                if (move.Length > 0) copy.Transform(Transform.Translation(move));
                ObjectAttributes a = (attrs != null && i < attrs.Count && attrs[i] != null ? attrs[i] : doc.CreateDefaultAttributes()).Duplicate();
                a.IsInstanceDefinitionObject = true;
                return RhinoObject.Make(doc, copy, a, Guid.NewGuid());
            }).ToList();
        }

        public InstanceDefinition Find(Guid instanceId, bool ignoreDeletedInstanceDefinitions) =>
            All.FirstOrDefault(d => d.Id == instanceId && !(ignoreDeletedInstanceDefinitions && d.IsDeleted));

        public InstanceDefinition Find(string instanceDefinitionName) =>
            All.FirstOrDefault(d => !d.IsDeleted && string.Equals(d.Name, instanceDefinitionName, StringComparison.OrdinalIgnoreCase));

        internal InstanceDefinition FindIndex(int index) => index >= 0 && index < All.Count && !All[index].IsDeleted ? All[index] : null;

        public bool Modify(int idefIndex, string newName, string newDescription, bool quiet)
        {
            var def = FindIndex(idefIndex);
            if (def == null) return false;
            def.Name = newName; def.Description = newDescription;
            return true;
        }

        /// <summary>Replaces the definition's objects with copies of the geometry (instances follow).</summary>
        public bool ModifyGeometry(int idefIndex, IEnumerable<GeometryBase> newGeometry, IEnumerable<ObjectAttributes> newAttributes)
        {
            var def = FindIndex(idefIndex);
            if (def == null) return false;
            SetGeometry(def, newGeometry, newAttributes, new Vector3d());
            return true;
        }

        /// <summary>"Block 01", "Block 02", ...: the first not taken.</summary>
        public string GetUnusedInstanceDefinitionName()
        {
            int n = 1;
            while (Find("Block " + n.ToString("00")) != null) n++;
            return "Block " + n.ToString("00");
        }
    }

    public class DimStyleTable : IEnumerable<DimensionStyle>
    {
        readonly List<DimensionStyle> styles = new List<DimensionStyle>();
        internal DimStyleTable(RhinoDoc doc)
        {
            var d = new DimensionStyle { Name = "Default" };
            if (d.Font == null) d.Font = new Font("Arial");
            Add(d, false);
        }

        public IEnumerator<DimensionStyle> GetEnumerator() => styles.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        /// <summary>Style 0 ("Default").</summary>
        public DimensionStyle Current => styles[0];

        /// <summary>Adds a copy; returns its index, or -1 when the name is empty or taken.</summary>
        public int Add(DimensionStyle dimstyle, bool reference)
        {
            if (string.IsNullOrEmpty(dimstyle.Name) || FindName(dimstyle.Name) != null) return -1;
            DimensionStyle copy = dimstyle.Duplicate();
            copy.Id = Guid.NewGuid();
            copy.Index = styles.Count;
            styles.Add(copy);
            return copy.Index;
        }

        public DimensionStyle FindName(string name) => styles.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
        public DimensionStyle FindId(Guid id) => styles.FirstOrDefault(s => s.Id == id);
        public DimensionStyle FindIndex(int index) => index >= 0 && index < styles.Count ? styles[index] : null;

        /// <summary>Copies every setting of newSettings into the table's style with that id, so a held reference to it sees them.</summary>
        public bool Modify(DimensionStyle newSettings, Guid dimstyleId, bool quiet)
        {
            var target = FindId(dimstyleId);
            if (target == null) return false;
            foreach (var p in typeof(DimensionStyle).GetProperties())
                if (p.CanRead && p.CanWrite && p.GetIndexParameters().Length == 0 && p.Name != "Id" && p.Name != "Index")
                    p.SetValue(target, p.GetValue(newSettings));
            return true;
        }
    }

    public class ViewTable
    {
        readonly RhinoDoc doc;
        internal ViewTable(RhinoDoc doc) { this.doc = doc; ActiveView = new RhinoView(); }
        public RhinoView ActiveView { get; }

        /// <summary>Draws the view: every enabled display conduit's PostDrawObjects runs once, drawing to the console.</summary>
        public void Redraw() => DisplayConduit.DrawAll(new DrawEventArgs(doc, ActiveView.ActiveViewport));
    }
}
