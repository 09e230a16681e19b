// A stand-in for the Rhino host (see README.md): the document's objects, attributes, layers and
// block definitions, held in memory.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Drawing;
using System.Linq;
using Rhino.Geometry;

namespace Rhino.DocObjects
{
    public enum ActiveSpace { None, ModelSpace, PageSpace }
    public enum ObjectColorSource { ColorFromLayer, ColorFromObject, ColorFromMaterial, ColorFromParent }

    public class ObjectAttributes
    {
        NameValueCollection userStrings = new NameValueCollection();
        List<int> groups = new List<int>();

        public int LayerIndex { get; set; }
        public ActiveSpace Space { get; set; } = ActiveSpace.ModelSpace;
        public string Name { get; set; }
        public ObjectColorSource ColorSource { get; set; }
        public Color ObjectColor { get; set; } = Color.Black;
        public double PlotWeight { get; set; }
        public bool Visible { get; set; } = true;
        /// <summary>True for the objects that make up a block definition.</summary>
        public bool IsInstanceDefinitionObject { get; internal set; }
        public Custom.UserDataList UserData { get; private set; } = new Custom.UserDataList();

        public string GetUserString(string key) => userStrings[key];
        /// <summary>A null value removes the key.</summary>
        public bool SetUserString(string key, string value)
        {
            if (value == null) userStrings.Remove(key); else userStrings[key] = value;
            return true;
        }
        /// <summary>A copy; enumerating it gives the keys.</summary>
        public NameValueCollection GetUserStrings() => new NameValueCollection(userStrings);

        public int GroupCount => groups.Count;
        public int[] GetGroupList() => groups.ToArray();
        public void AddToGroup(int groupIndex) { if (!groups.Contains(groupIndex)) groups.Add(groupIndex); }
        public void RemoveFromAllGroups() => groups.Clear();

        public ObjectAttributes Duplicate()
        {
            var a = (ObjectAttributes)MemberwiseClone();
            a.userStrings = new NameValueCollection(userStrings);
            a.groups = new List<int>(groups);
            a.UserData = new Custom.UserDataList(UserData);
            return a;
        }
    }

    public class RhinoObject
    {
        internal RhinoObject(RhinoDoc doc, GeometryBase geometry, ObjectAttributes attributes, Guid id)
        {
            Document = doc; Geometry = geometry; Attributes = attributes; Id = id;
        }

        /// <summary>The object made for a geometry: curve, block instance, annotation or plain object.</summary>
        internal static RhinoObject Make(RhinoDoc doc, GeometryBase g, ObjectAttributes a, Guid id)
        {
            switch (g)
            {
                case Curve _: return new CurveObject(doc, g, a, id);
                case InstanceReferenceGeometry _: return new InstanceObject(doc, g, a, id);
                case TextEntity _: return new TextObject(doc, g, a, id);
                case Leader _: return new LeaderObject(doc, g, a, id);
                case LinearDimension _: return new LinearDimensionObject(doc, g, a, id);
                case AngularDimension _: return new AngularDimensionObject(doc, g, a, id);
                case RadialDimension _: return new RadialDimensionObject(doc, g, a, id);
                // Any other geometry, such as a point, mesh or brep, gives a plain RhinoObject in
                // this stub, unlike RhinoCommon, which gives the matching subclass (PointObject,
                // MeshObject, BrepObject and so on), so a type test on those subclasses never
                // matches here.
                default: return new RhinoObject(doc, g, a, id);
            }
        }

        public Guid Id { get; }
        public RhinoDoc Document { get; }
        public GeometryBase Geometry { get; }
        public ObjectAttributes Attributes { get; }
        public ObjectType ObjectType => Geometry.ObjectType;
        public string Name => Attributes.Name;
        public bool Visible => Attributes.Visible;
        public int GroupCount => Attributes.GroupCount;
        public int[] GetGroupList() => Attributes.GetGroupList();
    }

    public class CurveObject : RhinoObject
    {
        internal CurveObject(RhinoDoc d, GeometryBase g, ObjectAttributes a, Guid id) : base(d, g, a, id) { }
        public Curve CurveGeometry => (Curve)Geometry;
    }

    public class InstanceObject : RhinoObject
    {
        internal InstanceObject(RhinoDoc d, GeometryBase g, ObjectAttributes a, Guid id) : base(d, g, a, id) { }
        public InstanceDefinition InstanceDefinition => Document.InstanceDefinitions.Find(((InstanceReferenceGeometry)Geometry).ParentIdefId, true);
        public Transform InstanceXform => ((InstanceReferenceGeometry)Geometry).Xform;

        /// <summary>The definition's objects placed by this instance's transform (same ids and attributes).</summary>
        public RhinoObject[] GetSubObjects()
        {
            var def = InstanceDefinition;
            if (def == null) return new RhinoObject[0];
            return def.GetObjects().Select(o =>
            {
                GeometryBase g = o.Geometry.Duplicate();
                g.Transform(InstanceXform);
                return Make(Document, g, o.Attributes, o.Id);
            }).ToArray();
        }
    }

    public class AnnotationObjectBase : RhinoObject
    {
        internal AnnotationObjectBase(RhinoDoc d, GeometryBase g, ObjectAttributes a, Guid id) : base(d, g, a, id) { }
        public AnnotationBase AnnotationGeometry => (AnnotationBase)Geometry;
    }
    public class TextObject : AnnotationObjectBase { internal TextObject(RhinoDoc d, GeometryBase g, ObjectAttributes a, Guid id) : base(d, g, a, id) { } }
    public class LeaderObject : AnnotationObjectBase { internal LeaderObject(RhinoDoc d, GeometryBase g, ObjectAttributes a, Guid id) : base(d, g, a, id) { } }
    public class LinearDimensionObject : AnnotationObjectBase { internal LinearDimensionObject(RhinoDoc d, GeometryBase g, ObjectAttributes a, Guid id) : base(d, g, a, id) { } }
    public class AngularDimensionObject : AnnotationObjectBase { internal AngularDimensionObject(RhinoDoc d, GeometryBase g, ObjectAttributes a, Guid id) : base(d, g, a, id) { } }
    public class RadialDimensionObject : AnnotationObjectBase { internal RadialDimensionObject(RhinoDoc d, GeometryBase g, ObjectAttributes a, Guid id) : base(d, g, a, id) { } }

    /// <summary>A picked object, as GetObject gives it.</summary>
    public class ObjRef
    {
        readonly RhinoObject obj;
        internal ObjRef(RhinoObject o) { obj = o; }
        public RhinoObject Object() => obj;
        public Guid ObjectId => obj.Id;
    }

    public class Layer
    {
        internal RhinoDoc Doc;
        public string Name { get; set; }
        public Color Color { get; set; } = Color.Black;
        /// <summary>Guid.Empty for a top layer.</summary>
        public Guid ParentLayerId { get; set; }
        public int Index { get; internal set; } = -1;
        public Guid Id { get; internal set; }
        public bool HasName => !string.IsNullOrEmpty(Name);

        Layer Parent => ParentLayerId == Guid.Empty ? null : Doc?.Layers.FindId(ParentLayerId);

        /// <summary>The names from the top layer down, joined by "::".</summary>
        public string FullPath => Parent == null ? Name : Parent.FullPath + "::" + Name;

        /// <summary>True when otherLayer is this layer's parent, at any depth.</summary>
        public bool IsChildOf(Layer otherLayer)
        {
            for (Layer p = Parent; p != null; p = p.Parent)
                if (p.Id == otherLayer.Id) return true;
            return false;
        }

        /// <summary>The direct children, or null when there are none.</summary>
        public Layer[] GetChildren()
        {
            Layer[] c = Doc == null ? new Layer[0] : Doc.Layers.Where(l => l.ParentLayerId == Id).ToArray();
            return c.Length == 0 ? null : c;
        }
    }

    public class InstanceDefinition
    {
        internal RhinoDoc Doc;
        internal List<RhinoObject> Objects = new List<RhinoObject>();
        public int Index { get; internal set; }
        public Guid Id { get; internal set; }
        public string Name { get; internal set; }
        public string Description { get; internal set; }
        public bool IsDeleted { get; internal set; }

        public RhinoObject[] GetObjects() => Objects.ToArray();

        /// <summary>The model's instances of this definition (any wheretoLook value reads the model).</summary>
        public InstanceObject[] GetReferences(int wheretoLook) =>
            Doc.Objects.OfType<InstanceObject>().Where(o => ((InstanceReferenceGeometry)o.Geometry).ParentIdefId == Id).ToArray();

        public bool InUse(int wheretoLook) => GetReferences(wheretoLook).Length > 0;
    }
}

namespace Rhino.DocObjects.Custom
{
    public class UserData { }

    public class UserDataList : List<UserData>
    {
        internal UserDataList() { }
        internal UserDataList(IEnumerable<UserData> items) : base(items) { }
        /// <summary>The first item of exactly that type, or null.</summary>
        public UserData Find(Type userdataType) => this.FirstOrDefault(u => u.GetType() == userdataType);
    }
}
