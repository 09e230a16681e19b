// Stand-in for the Rhino host (not vendor code): annotations, text and dimension styles, written
// from the callers in 003 and 006.
// The stand-in's font metric is fixed: a text is 0.6 * TextHeight wide per character and
// TextHeight tall, whatever the font. In the text's plane the style's horizontal alignment puts
// that box at x 0..w (Left) or -w/2..w/2 (Center), and the vertical alignment (Bottom,
// BottomOfBoundingBox) at y 0..h.
using System;
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.DocObjects
{
    /// <summary>The kinds of geometry the callers test for; combinable as a filter.</summary>
    [Flags]
    public enum ObjectType { None = 0, Point = 1, Curve = 2, Brep = 4, Mesh = 8, Annotation = 16, InstanceReference = 32 }

    public enum TextHorizontalAlignment { Left, Center }
    public enum TextVerticalAlignment { Bottom, BottomOfBoundingBox }

    public class Font
    {
        public Font(string familyName) { FaceName = familyName; }
        public string FaceName { get; }
    }

    /// <summary>Index and Id are given by the document's table when the style is added.</summary>
    public class DimensionStyle
    {
        public enum ArrowType { None, SolidTriangle }
        public string Name { get; set; }
        public Guid Id { get; set; } = Guid.NewGuid();
        public int Index { get; set; } = -1;
        public double TextHeight { get; set; } = 1;
        public TextHorizontalAlignment TextHorizontalAlignment { get; set; } = TextHorizontalAlignment.Left;
        public TextVerticalAlignment TextVerticalAlignment { get; set; } = TextVerticalAlignment.Bottom;
        public double DimensionScale { get; set; } = 1;
        public ArrowType LeaderArrowType { get; set; } = ArrowType.SolidTriangle;
        public double LeaderArrowLength { get; set; } = 1;
        public Font Font { get; set; } = new Font("Arial");
        /// <summary>A copy with the same Name, Id and Index.</summary>
        public DimensionStyle Duplicate() => (DimensionStyle)MemberwiseClone();
    }
}

namespace Rhino.Geometry
{
    /// <summary>Justification of Objects.AddText; BottomLeft is the style's Left/Bottom.</summary>
    public enum TextJustification { BottomLeft }

    public abstract class AnnotationBase : GeometryBase
    {
        public override ObjectType ObjectType => ObjectType.Annotation;
        public Plane Plane { get; set; }
        public string PlainText { get; internal set; } = "";
        /// <summary>The style the annotation was made with (Nothing without one).</summary>
        public DimensionStyle DimensionStyle { get; internal set; }
        public override bool Transform(Transform xform) { var p = Plane; p.Transform(xform); Plane = p; return true; }
        internal override IEnumerable<Point3d> SpanPoints() { yield return Plane.Origin; }
    }

    public class AngularDimension : AnnotationBase { }
    public class Leader : AnnotationBase { }
    public class LinearDimension : AnnotationBase { }
    public class RadialDimension : AnnotationBase { }

    public class TextEntity : AnnotationBase
    {
        /// <summary>Height and alignments as read from the style when the text was made.</summary>
        public double TextHeight { get; set; } = 1;
        internal TextHorizontalAlignment HorizontalAlignment;

        /// <summary>A text in plane using the style's height and alignments, turned by rotationRadians about the plane's Z.</summary>
        public static TextEntity Create(string text, Plane plane, DimensionStyle style, bool wrapped, double rectWidth, double rotationRadians)
        {
            if (rotationRadians != 0)
            {
                Vector3d x = plane.XAxis, y = plane.YAxis;
                x.Rotate(rotationRadians, plane.ZAxis); y.Rotate(rotationRadians, plane.ZAxis);
                plane.XAxis = x; plane.YAxis = y;
            }
            return new TextEntity
            {
                PlainText = text ?? "", Plane = plane, DimensionStyle = style, TextHeight = style.TextHeight,
                HorizontalAlignment = style.TextHorizontalAlignment
            };
        }

        public new TextEntity Duplicate() => (TextEntity)base.Duplicate();

        /// <summary>The four corners of the text's box in world coordinates.</summary>
        internal override IEnumerable<Point3d> SpanPoints()
        {
            double w = 0.6 * TextHeight * PlainText.Length, h = TextHeight;
            double x0 = HorizontalAlignment == TextHorizontalAlignment.Center ? -w / 2 : 0, y0 = 0;
            yield return Plane.PointAt(x0, y0);
            yield return Plane.PointAt(x0 + w, y0);
            yield return Plane.PointAt(x0 + w, y0 + h);
            yield return Plane.PointAt(x0, y0 + h);
        }
    }
}
