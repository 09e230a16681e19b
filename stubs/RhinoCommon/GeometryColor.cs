// Stand-in for the Rhino host (not vendor code): the HSL colour 003 builds, with the usual HSL to
// RGB conversion (hue, saturation and luminance all in 0..1).
using System;
using System.Drawing;

namespace Rhino.Display
{
    public struct ColorHSL
    {
        private readonly double H, S, L;
        public ColorHSL(double hue, double saturation, double luminance) { H = hue; S = saturation; L = luminance; }
        public Color ToArgbColor()
        {
            double q = L < 0.5 ? L * (1 + S) : L + S - L * S, p = 2 * L - q;
            Func<double, int> c = t =>
            {
                t -= Math.Floor(t);
                double v = t < 1.0 / 6 ? p + (q - p) * 6 * t : t < 0.5 ? q : t < 2.0 / 3 ? p + (q - p) * (2.0 / 3 - t) * 6 : p;
                return (int)Math.Round(Math.Max(0, Math.Min(1, v)) * 255);
            };
            return Color.FromArgb(c(H + 1.0 / 3), c(H), c(H - 1.0 / 3));
        }
    }
}
