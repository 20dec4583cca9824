// Stand-in for the editor's imaging API (namespace PaintDotNet): pixels, surfaces, regions and helpers.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace PaintDotNet
{
    /// <summary>A pixel in B, G, R, A byte order, as the surfaces store it.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct ColorBgra
    {
        public byte B;
        public byte G;
        public byte R;
        public byte A;

        public static ColorBgra FromBgra(byte b, byte g, byte r, byte a)
        {
            ColorBgra c;
            c.B = b; c.G = g; c.R = r; c.A = a;
            return c;
        }

        public Color ToColor()
        {
            return Color.FromArgb(A, R, G, B);
        }

        /// <summary>Luma from 0 to 1 (weights 0.299, 0.587, 0.114).</summary>
        public double GetIntensity()
        {
            return (0.114 * B + 0.587 * G + 0.299 * R) / 255.0;
        }

        public byte GetIntensityByte()
        {
            return (byte)Math.Round(GetIntensity() * 255.0);
        }
    }

    public enum ResamplingAlgorithm { SuperSampling }

    /// <summary>Width x height pixels in unmanaged memory, rows packed one after another.</summary>
    public sealed unsafe class Surface : IDisposable
    {
        private IntPtr scan0;
        private readonly int width;
        private readonly int height;

        public Surface(int width, int height)
        {
            this.width = width;
            this.height = height;
            long bytes = Math.Max(1L, (long)width * height * 4);
            scan0 = Marshal.AllocHGlobal(new IntPtr(bytes));
            byte* p = (byte*)scan0;
            for (long i = 0; i < bytes; i++) p[i] = 0;
        }

        public Surface(Size size) : this(size.Width, size.Height) { }

        public int Width { get { return width; } }
        public int Height { get { return height; } }
        public int Stride { get { return width * 4; } }
        public Size Size { get { return new Size(width, height); } }
        public Rectangle Bounds { get { return new Rectangle(0, 0, width, height); } }

        public ColorBgra* GetPointAddressUnchecked(int x, int y)
        {
            return (ColorBgra*)scan0 + ((long)y * width + x);
        }

        public ColorBgra this[int x, int y]
        {
            get { CheckPoint(x, y); return *GetPointAddressUnchecked(x, y); }
            set { CheckPoint(x, y); *GetPointAddressUnchecked(x, y) = value; }
        }

        private void CheckPoint(int x, int y)
        {
            if (x < 0 || y < 0 || x >= width || y >= height)
                throw new ArgumentOutOfRangeException("x, y", "(" + x + ", " + y + ") is outside the surface");
        }

        /// <summary>Resamples source into this surface: each pixel averages the source pixels it covers.</summary>
        public void FitSurface(ResamplingAlgorithm algorithm, Surface source)
        {
            // Each destination pixel here averages the whole source pixels between integer bounds.
            // For a 3-wide source fitted into 2 columns, x = 0 takes source column 0 and x = 1
            // takes columns 1 and 2. The editor's super-sampling instead weights each partly
            // covered source pixel by the share of it that is covered.
            for (int y = 0; y < height; y++)
            {
                int sy0 = (int)((long)y * source.height / height);
                int sy1 = Math.Max(sy0 + 1, (int)((long)(y + 1) * source.height / height));
                for (int x = 0; x < width; x++)
                {
                    int sx0 = (int)((long)x * source.width / width);
                    int sx1 = Math.Max(sx0 + 1, (int)((long)(x + 1) * source.width / width));
                    double b = 0, g = 0, r = 0, a = 0;
                    int n = 0;
                    for (int sy = sy0; sy < sy1; sy++)
                    {
                        for (int sx = sx0; sx < sx1; sx++)
                        {
                            ColorBgra c = *source.GetPointAddressUnchecked(sx, sy);
                            b += c.B * c.A; g += c.G * c.A; r += c.R * c.A; a += c.A;
                            n++;
                        }
                    }
                    ColorBgra o = a > 0
                        ? ColorBgra.FromBgra(Utility.ClampToByte(b / a), Utility.ClampToByte(g / a), Utility.ClampToByte(r / a), Utility.ClampToByte(a / n))
                        : default(ColorBgra);
                    *GetPointAddressUnchecked(x, y) = o;
                }
            }
        }

        /// <summary>
        /// A bitmap made over this surface's pixels. Under Mono it holds a copy taken when it is
        /// made, so later changes to the surface do not reach it.
        /// </summary>
        public Bitmap CreateAliasedBitmap()
        {
            return new Bitmap(width, height, Stride, PixelFormat.Format32bppArgb, scan0);
        }

        public void Dispose()
        {
            if (scan0 != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(scan0);
                scan0 = IntPtr.Zero;
            }
        }
    }

    public class RenderArgs
    {
        private readonly Surface surface;
        private Bitmap bitmap;

        public RenderArgs(Surface surface)
        {
            this.surface = surface;
        }

        public Surface Surface { get { return surface; } }
        public Rectangle Bounds { get { return surface.Bounds; } }
        public Size Size { get { return surface.Size; } }

        /// <summary>Surface's pixels as a bitmap, made when it is first asked for.</summary>
        public Bitmap Bitmap
        {
            get
            {
                if (bitmap == null) bitmap = surface.CreateAliasedBitmap();
                return bitmap;
            }
        }
    }

    /// <summary>A region made of rectangles.</summary>
    public class PdnRegion
    {
        private readonly List<Rectangle> rects = new List<Rectangle>();

        public PdnRegion(Rectangle rect)
        {
            rects.Add(rect);
        }

        internal PdnRegion(IEnumerable<Rectangle> rectangles)
        {
            rects.AddRange(rectangles);
        }

        /// <summary>
        /// The rectangles come back exactly as they were added, including empty or overlapping
        /// ones. The editor's PdnRegion returns its area as non-overlapping scans of the region.
        /// </summary>
        public Rectangle[] GetRegionScansInt()
        {
            return rects.ToArray();
        }

        public bool IsVisible(int x, int y)
        {
            foreach (Rectangle r in rects)
                if (r.Contains(x, y)) return true;
            return false;
        }

        internal PdnRegion Clip(Rectangle bounds)
        {
            List<Rectangle> clipped = new List<Rectangle>();
            foreach (Rectangle r in rects)
            {
                Rectangle c = Rectangle.Intersect(r, bounds);
                if (!c.IsEmpty) clipped.Add(c);
            }
            return new PdnRegion(clipped);
        }
    }

    public static class Utility
    {
        public static byte ClampToByte(double x)
        {
            if (x > 255) return 255;
            if (x < 0) return 0;
            return (byte)x;
        }

        /// <summary>The size that fits within maxEdgeLength on its longer side, keeping the aspect.</summary>
        public static Size ComputeThumbnailSize(Size original, int maxEdgeLength)
        {
            if (original.Width >= original.Height)
                return new Size(maxEdgeLength, Math.Max(1, (int)((long)original.Height * maxEdgeLength / original.Width)));
            return new Size(Math.Max(1, (int)((long)original.Width * maxEdgeLength / original.Height)), maxEdgeLength);
        }

        public static Icon ImageToIcon(Image image)
        {
            using (Bitmap bitmap = new Bitmap(image))
                return Icon.FromHandle(bitmap.GetHicon());
        }
    }

    /// <summary>Hue in degrees (0..359), saturation in percent.</summary>
    public class HsvColor
    {
        public int Hue;
        public int Saturation;

        /// <summary>
        /// Only hue and saturation are filled here. The editor's HsvColor also has a Value field,
        /// which its FromColor sets as well.
        /// </summary>
        public static HsvColor FromColor(Color color)
        {
            int max = Math.Max(color.R, Math.Max(color.G, color.B));
            int min = Math.Min(color.R, Math.Min(color.G, color.B));
            HsvColor hsv = new HsvColor();
            hsv.Saturation = max == 0 ? 0 : (max - min) * 100 / max;
            hsv.Hue = max == min ? 0 : (int)color.GetHue() % 360;
            return hsv;
        }
    }

    public class UnaryPixelOps
    {
        /// <summary>Copies the source into the destination inside the rectangles.</summary>
        public class Identity
        {
            public unsafe void Apply(Surface dst, Surface src, Rectangle[] rois, int startIndex, int length)
            {
                for (int i = startIndex; i < startIndex + length; i++)
                {
                    Rectangle r = Rectangle.Intersect(rois[i], Rectangle.Intersect(dst.Bounds, src.Bounds));
                    for (int y = r.Top; y < r.Bottom; y++)
                    {
                        ColorBgra* s = src.GetPointAddressUnchecked(r.Left, y);
                        ColorBgra* d = dst.GetPointAddressUnchecked(r.Left, y);
                        for (int x = r.Left; x < r.Right; x++) *d++ = *s++;
                    }
                }
            }
        }
    }

    public static class PdnInfo
    {
        public static void OpenUrl(IWin32Window owner, string url)
        {
            try
            {
                Process.Start(url);
            }
            catch (Exception ex)
            {
                MessageBox.Show(owner, "Could not open " + url + ": " + ex.Message);
            }
        }
    }

    public delegate void ProgressEventHandler(object sender, ProgressEventArgs e);

    public class ProgressEventArgs : EventArgs
    {
        private readonly double percent;

        public ProgressEventArgs(double percent)
        {
            this.percent = percent;
        }

        public double Percent { get { return percent; } }
    }
}
