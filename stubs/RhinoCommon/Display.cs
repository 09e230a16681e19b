// A stand-in for the Rhino host (see README.md): display conduits, views and the renderer.
// The renderer is the console: each draw call writes one line naming the call, its text if any and
// its geometry in world coordinates (a dot, placed on screen, gives its client pixel position).
// Viewport mapping, fixed: world (X, Y, Z) shows at client pixel (400 + X, 300 - Y).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using Rhino.Geometry;

namespace Rhino.Display
{
    public enum DepthMode { Neutral, AlwaysInFront, AlwaysInBack }

    public class DisplayBitmap
    {
        public DisplayBitmap(Bitmap bitmap) { }
    }

    public class RhinoView
    {
        internal RhinoView() { }
        public RhinoViewport ActiveViewport { get; } = new RhinoViewport();
    }

    public class RhinoViewport
    {
        internal RhinoViewport() { }
        /// <summary>World XY (the stand-in's views are never turned).</summary>
        public Plane ConstructionPlane() => Plane.WorldXY;
        /// <summary>Client pixel (400 + X, 300 - Y).</summary>
        public Point2d WorldToClient(Point3d worldPoint) => new Point2d(400 + worldPoint.X, 300 - worldPoint.Y);
    }

    public class DrawEventArgs : EventArgs
    {
        internal DrawEventArgs(RhinoDoc doc, RhinoViewport viewport) { RhinoDoc = doc; Viewport = viewport; }
        public RhinoDoc RhinoDoc { get; }
        public RhinoViewport Viewport { get; }
        public DisplayPipeline Display { get; } = new DisplayPipeline();
    }

    /// <summary>An enabled conduit draws each time a document's views are redrawn.</summary>
    public class DisplayConduit
    {
        static readonly List<DisplayConduit> enabled = new List<DisplayConduit>();

        public bool Enabled
        {
            get { lock (enabled) return enabled.Contains(this); }
            set { lock (enabled) { enabled.Remove(this); if (value) enabled.Add(this); } }
        }

        protected virtual void PostDrawObjects(DrawEventArgs e) { }

        internal static void DrawAll(DrawEventArgs e)
        {
            DisplayConduit[] all;
            lock (enabled) all = enabled.ToArray();
            foreach (var c in all) c.PostDrawObjects(e);
        }
    }

    /// <summary>The renderer: one console line per draw call.</summary>
    public class DisplayPipeline
    {
        internal DisplayPipeline() { }
        public DepthMode DepthMode { get; set; }

        static string P(Point3d p) => string.Format(CultureInfo.InvariantCulture, "({0:0.###},{1:0.###},{2:0.###})", p.X, p.Y, p.Z);
        static void Out(string call, string what) => Console.WriteLine("[display] " + call + " " + what);

        public void DrawAnnotation(AnnotationBase annotation, Color color) => Out("DrawAnnotation", "\"" + annotation.PlainText + "\" at " + P(annotation.Plane.Origin));
        public void DrawText(TextEntity text, Color color) => Out("DrawText", "\"" + text.PlainText + "\" at " + P(text.Plane.Origin));
        public void DrawLine(Line line, Color color) => Out("DrawLine", P(line.From) + "-" + P(line.To));
        public void DrawArrow(Line line, Color color, double screenSize, double relativeSize) => Out("DrawArrow", P(line.From) + "->" + P(line.To));
        public void DrawCircle(Circle circle, Color color, int thickness) =>
            Out("DrawCircle", "center " + P(circle.Center) + " radius " + circle.Radius.ToString(CultureInfo.InvariantCulture));
        public void DrawCurve(Curve curve, Color color) => DrawCurve(curve, color, 1);
        public void DrawCurve(Curve curve, Color color, int thickness) =>
            Out("DrawCurve", string.Join("-", new[] { P(curve.PointAtStart) }.Concat(curve.DuplicateSegments().Select(s => P(s.PointAtEnd)))));
        public void DrawDot(float screenX, float screenY, string text, Color dotColor, Color textColor) =>
            Out("DrawDot", "\"" + text + "\" at client " + string.Format(CultureInfo.InvariantCulture, "({0},{1})", screenX, screenY));
    }
}
