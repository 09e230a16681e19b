// A stand-in for the Rhino host (see README.md): the document, held in memory.
// WriteFile writes a plain text listing of the document instead of a .3dm file.
using System;
using System.Globalization;
using System.IO;
using System.Text;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;

namespace Rhino
{
    public class RhinoDoc
    {
        /// <summary>The last document created, unless set since.</summary>
        public static RhinoDoc ActiveDoc { get; set; }

        /// <summary>A new empty document (layer "Default", dimension style "Default"), made active.</summary>
        public static RhinoDoc Create(string modelTemplateFileName = null)
        {
            var doc = new RhinoDoc();
            ActiveDoc = doc;
            return doc;
        }

        RhinoDoc()
        {
            Objects = new ObjectTable(this);
            Layers = new LayerTable(this);
            InstanceDefinitions = new InstanceDefinitionTable(this);
            DimStyles = new DimStyleTable(this);
            Views = new ViewTable(this);
        }

        public ObjectTable Objects { get; }
        public LayerTable Layers { get; }
        public InstanceDefinitionTable InstanceDefinitions { get; }
        public DimStyleTable DimStyles { get; }
        public ViewTable Views { get; }
        public double ModelAbsoluteTolerance { get; set; } = 0.001;
        public UnitSystem ModelUnitSystem { get; set; } = UnitSystem.Millimeters;
        /// <summary>The file the document was last written to with UpdateDocumentPath; null before.</summary>
        public string Path { get; private set; }

        /// <summary>Attributes for a new object: the current layer, model space.</summary>
        public ObjectAttributes CreateDefaultAttributes() => new ObjectAttributes { LayerIndex = Layers.CurrentLayer.Index };

        static readonly string[][] unitNames =
        {
            new[] { "", "none", "none" }, new[] { "mm", "millimeter", "millimeters" }, new[] { "cm", "centimeter", "centimeters" },
            new[] { "dm", "decimeter", "decimeters" }, new[] { "m", "meter", "meters" }, new[] { "dam", "dekameter", "dekameters" },
            new[] { "hm", "hectometer", "hectometers" }, new[] { "km", "kilometer", "kilometers" }, new[] { "in", "inch", "inches" },
            new[] { "ft", "foot", "feet" }, new[] { "yd", "yard", "yards" },
        };

        /// <summary>The model unit's name: abbreviated ("mm"), else singular or plural, capitalized on request.</summary>
        public string GetUnitSystemName(bool modelUnits, bool capitalize, bool singular, bool abbreviate)
        {
            string[] n = unitNames[(int)ModelUnitSystem];
            string name = abbreviate ? n[0] : singular ? n[1] : n[2];
            return capitalize && name.Length > 0 ? char.ToUpperInvariant(name[0]) + name.Substring(1) : name;
        }

        /// <summary>
        /// Writes a plain text listing: the layers, the block definitions and their objects, then the
        /// model objects (id, type, layer, name, user strings). With UpdateDocumentPath, Path becomes path.
        /// </summary>
        public bool WriteFile(string path, FileIO.FileWriteOptions options)
        {
            var sb = new StringBuilder("Rhino stand-in document, units " + ModelUnitSystem + "\n");
            foreach (Layer l in Layers) sb.AppendFormat("layer {0} {1}\n", l.Index, l.FullPath);
            foreach (InstanceDefinition d in InstanceDefinitions)
            {
                sb.AppendFormat("block {0} \"{1}\"\n", d.Index, d.Name);
                foreach (RhinoObject o in d.GetObjects()) List(sb, "  ", o, options);
            }
            foreach (RhinoObject o in Objects) List(sb, "", o, options);
            File.WriteAllText(path, sb.ToString());
            if (options != null && options.UpdateDocumentPath) Path = path;
            return true;
        }

        void List(StringBuilder sb, string indent, RhinoObject o, FileIO.FileWriteOptions options)
        {
            var layer = Layers.FindIndex(o.Attributes.LayerIndex);
            sb.AppendFormat(CultureInfo.InvariantCulture, "{0}{1} {2} layer={3} name={4}", indent, o.Id, o.ObjectType, layer?.FullPath, o.Name);
            if (options == null || options.WriteUserData)
                foreach (string key in o.Attributes.GetUserStrings()) sb.AppendFormat(" {0}={1}", key, o.Attributes.GetUserString(key));
            sb.Append('\n');
        }
    }
}
