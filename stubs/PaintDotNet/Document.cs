// Stand-in for the editor's document model and file types (namespace PaintDotNet).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace PaintDotNet
{
    public abstract class Layer : IDisposable
    {
        public abstract int Width { get; }
        public abstract int Height { get; }
        public abstract void Dispose();
    }

    public class BitmapLayer : Layer
    {
        private readonly Surface surface;

        public BitmapLayer(Surface surface)
        {
            this.surface = surface;
        }

        public Surface Surface { get { return surface; } }
        public override int Width { get { return surface.Width; } }
        public override int Height { get { return surface.Height; } }

        public override void Dispose()
        {
            surface.Dispose();
        }
    }

    public class Document : IDisposable
    {
        private readonly Size size;
        private readonly List<Layer> layers = new List<Layer>();

        public Document(int width, int height)
        {
            size = new Size(width, height);
        }

        public Document(Size size) : this(size.Width, size.Height) { }

        public Size Size { get { return size; } }
        public List<Layer> Layers { get { return layers; } }

        public void Render(RenderArgs args)
        {
            Render(args, true);
        }

        /// <summary>Flattens the layers, bottom first, each drawn over the ones below with its alpha.</summary>
        public unsafe void Render(RenderArgs args, bool clearBackground)
        {
            Surface dst = args.Surface;
            Rectangle r = Rectangle.Intersect(dst.Bounds, new Rectangle(Point.Empty, size));
            if (clearBackground)
                for (int y = 0; y < dst.Height; y++)
                    for (int x = 0; x < dst.Width; x++)
                        *dst.GetPointAddressUnchecked(x, y) = default(ColorBgra);
            // In this stub every layer is drawn with plain alpha compositing at full opacity;
            // Paint.NET's document also honours each layer's visibility, opacity and blend mode,
            // which this Layer lacks.
            foreach (Layer layer in layers)
            {
                Surface src = ((BitmapLayer)layer).Surface;
                Rectangle lr = Rectangle.Intersect(r, src.Bounds);
                for (int y = lr.Top; y < lr.Bottom; y++)
                {
                    for (int x = lr.Left; x < lr.Right; x++)
                    {
                        ColorBgra s = *src.GetPointAddressUnchecked(x, y);
                        ColorBgra* d = dst.GetPointAddressUnchecked(x, y);
                        *d = Over(s, *d);
                    }
                }
            }
        }

        private static ColorBgra Over(ColorBgra s, ColorBgra d)
        {
            if (s.A == 255 || d.A == 0) return s;
            if (s.A == 0) return d;
            double sa = s.A / 255.0, da = d.A / 255.0 * (1 - sa), a = sa + da;
            return ColorBgra.FromBgra(
                Utility.ClampToByte((s.B * sa + d.B * da) / a + 0.5),
                Utility.ClampToByte((s.G * sa + d.G * da) / a + 0.5),
                Utility.ClampToByte((s.R * sa + d.R * da) / a + 0.5),
                Utility.ClampToByte(a * 255 + 0.5));
        }

        /// <summary>A one-layer document holding the picture's pixels.</summary>
        public static Document FromImage(Image image)
        {
            Document doc = new Document(image.Width, image.Height);
            Surface surface = new Surface(image.Width, image.Height);
            Bitmap bitmap = image as Bitmap ?? new Bitmap(image);
            BitmapData data = bitmap.LockBits(surface.Bounds, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
            byte[] row = new byte[surface.Stride];
            for (int y = 0; y < surface.Height; y++)
            {
                Marshal.Copy(new IntPtr(data.Scan0.ToInt64() + (long)y * data.Stride), row, 0, row.Length);
                unsafe { Marshal.Copy(row, 0, new IntPtr(surface.GetPointAddressUnchecked(0, y)), row.Length); }
            }
            bitmap.UnlockBits(data);
            if (bitmap != image) bitmap.Dispose();
            doc.Layers.Add(new BitmapLayer(surface));
            return doc;
        }

        public void Dispose()
        {
            foreach (Layer layer in layers) layer.Dispose();
        }
    }

    [Flags]
    public enum FileTypeFlags
    {
        None = 0,
        SupportsLoading = 1,
        SupportsSaving = 2,
        SupportsLayers = 4,
    }

    public class SaveConfigToken
    {
    }

    public interface IFileTypeFactory
    {
        FileType[] GetFileTypeInstances();
    }

    public abstract class FileType
    {
        private readonly string name;
        private readonly string[] extensions;

        /// <summary>
        /// The flags are dropped in this stub, so there are no SupportsLoading or SupportsSaving
        /// properties; Paint.NET's FileType keeps the flags and exposes them.
        /// </summary>
        protected FileType(string name, FileTypeFlags flags, string[] extensions)
        {
            this.name = name;
            this.extensions = extensions;
        }

        public Document Load(Stream input)
        {
            return OnLoad(input);
        }

        public void Save(Document input, Stream output, SaveConfigToken token, Surface scratchSurface, ProgressEventHandler callback, bool rememberToken)
        {
            // rememberToken is ignored here; in Paint.NET it makes the file type keep the token as
            // its last-used settings.
            OnSave(input, output, token, scratchSurface, callback);
        }

        public SaveConfigToken CreateDefaultSaveConfigToken()
        {
            // Always a plain SaveConfigToken in this stub; Paint.NET asks the virtual
            // OnCreateDefaultSaveConfigToken, so a file type can supply its own settings.
            return new SaveConfigToken();
        }

        protected virtual Document OnLoad(Stream input)
        {
            throw new NotSupportedException(name + " cannot be opened");
        }

        protected virtual void OnSave(Document input, Stream output, SaveConfigToken token, Surface scratchSurface, ProgressEventHandler callback)
        {
            throw new NotSupportedException(name + " cannot be saved");
        }

        /// <summary>
        /// The file type that owns the file's extension: the plug-ins in FileTypes/ beside this
        /// library first, found through their IFileTypeFactory, then PNG, BMP and JPEG.
        /// </summary>
        public static FileType ForFile(string fileName)
        {
            string ext = Path.GetExtension(fileName).ToLowerInvariant();
            List<FileType> types = new List<FileType>();
            string dir = Path.Combine(Path.GetDirectoryName(typeof(FileType).Assembly.Location), "FileTypes");
            if (Directory.Exists(dir))
            {
                foreach (string dll in Directory.GetFiles(dir, "*.dll"))
                {
                    foreach (Type t in Assembly.LoadFrom(dll).GetTypes())
                    {
                        if (typeof(IFileTypeFactory).IsAssignableFrom(t) && !t.IsAbstract)
                            types.AddRange(((IFileTypeFactory)Activator.CreateInstance(t)).GetFileTypeInstances());
                    }
                }
            }
            types.Add(new PngFileType());
            types.Add(new GdiPlusFileType("BMP", ImageFormat.Bmp, ".bmp"));
            types.Add(new GdiPlusFileType("JPEG", ImageFormat.Jpeg, ".jpg", ".jpeg"));
            foreach (FileType type in types)
                if (Array.IndexOf(type.extensions, ext) >= 0) return type;
            throw new NotSupportedException("No file type opens " + ext + " files");
        }
    }

    /// <summary>A format that System.Drawing reads and writes.</summary>
    public class GdiPlusFileType : FileType
    {
        private readonly ImageFormat format;

        public GdiPlusFileType(string name, ImageFormat format, params string[] extensions)
            : base(name, FileTypeFlags.SupportsLoading | FileTypeFlags.SupportsSaving, extensions)
        {
            this.format = format;
        }

        protected override Document OnLoad(Stream input)
        {
            using (Image image = Image.FromStream(input))
                return Document.FromImage(image);
        }

        protected override void OnSave(Document input, Stream output, SaveConfigToken token, Surface scratchSurface, ProgressEventHandler callback)
        {
            using (Surface flat = new Surface(input.Size))
            {
                input.Render(new RenderArgs(flat));
                using (Bitmap bitmap = flat.CreateAliasedBitmap())
                    bitmap.Save(output, format);
            }
        }
    }

    public sealed class PngFileType : GdiPlusFileType
    {
        public PngFileType() : base("PNG", ImageFormat.Png, ".png") { }
    }
}
