// Stand-in for the editor's effect API (namespace PaintDotNet.Effects), with its two built-in blurs.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using PaintDotNet.PropertySystem;

namespace PaintDotNet.Effects
{
    [Flags]
    public enum EffectFlags
    {
        None = 0,
        Configurable = 1,
    }

    public enum EffectCategory
    {
        Effect,
        Adjustment,
    }

    [AttributeUsage(AttributeTargets.Class)]
    public sealed class EffectCategoryAttribute : Attribute
    {
        /// <summary>
        /// The category is dropped here. The editor's attribute keeps it in a Category property,
        /// which decides whether the effect goes in the Effects menu or the Adjustments menu.
        /// </summary>
        public EffectCategoryAttribute(EffectCategory category) { }
    }

    public static class SubmenuNames
    {
        public const string Photo = "Photo";
        public const string Blurs = "Blurs";
    }

    public abstract class EffectConfigToken : ICloneable
    {
        protected EffectConfigToken() { }

        protected EffectConfigToken(EffectConfigToken copyMe) { }

        public abstract object Clone();
    }

    public class EffectEnvironmentParameters
    {
        private readonly PdnRegion selection;

        /// <summary>
        /// Only the selection is kept here, and the colours, brush width and source surface are
        /// ignored. The editor's class stores them and returns them through its PrimaryColor,
        /// SecondaryColor, BrushWidth and SourceSurface properties.
        /// </summary>
        public EffectEnvironmentParameters(ColorBgra primaryColor, ColorBgra secondaryColor, float brushWidth, PdnRegion selection, Surface sourceSurface)
        {
            this.selection = selection;
        }

        /// <summary>The selection clipped to the bounds; the whole of the bounds where none was set.</summary>
        public PdnRegion GetSelection(Rectangle boundingRect)
        {
            return selection == null ? new PdnRegion(boundingRect) : selection.Clip(boundingRect);
        }
    }

    public abstract class Effect
    {
        private readonly string name;
        private readonly EffectFlags flags;
        private EffectEnvironmentParameters environmentParameters =
            new EffectEnvironmentParameters(default(ColorBgra), default(ColorBgra), 2.0f, null, null);
        private EffectConfigToken renderToken;
        private RenderArgs renderDst;
        private RenderArgs renderSrc;

        /// <summary>
        /// The image and submenu name are ignored here. The editor's Effect keeps them and exposes
        /// them through its Image and SubMenuName properties, which give the effect's menu icon and
        /// its submenu.
        /// </summary>
        protected Effect(string name, Image image, string subMenuName, EffectFlags flags)
        {
            this.name = name;
            this.flags = flags;
        }

        public string Name { get { return name; } }
        public EffectFlags EffectFlags { get { return flags; } }

        public EffectEnvironmentParameters EnvironmentParameters
        {
            get { return environmentParameters; }
            set { environmentParameters = value; }
        }

        public virtual EffectConfigDialog CreateConfigDialog()
        {
            return null;
        }

        /// <summary>Keeps what the next Render(rois, startIndex, length) renders with.</summary>
        public void SetRenderInfo(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs)
        {
            renderToken = parameters;
            renderDst = dstArgs;
            renderSrc = srcArgs;
            OnSetRenderInfo(parameters, dstArgs, srcArgs);
        }

        protected virtual void OnSetRenderInfo(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs) { }

        public abstract void Render(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs, Rectangle[] rois, int startIndex, int length);

        public void Render(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs, Rectangle[] rois)
        {
            Render(parameters, dstArgs, srcArgs, rois, 0, rois.Length);
        }

        public void Render(Rectangle[] rois, int startIndex, int length)
        {
            Render(renderToken, renderDst, renderSrc, rois, startIndex, length);
        }

        /// <summary>Effect types by name: the built-in blurs and the effect plug-ins in the folder.</summary>
        public static Dictionary<string, Type> FindEffects(string folder)
        {
            List<Type> types = new List<Type> { typeof(GaussianBlurEffect), typeof(UnfocusEffect) };
            if (Directory.Exists(folder))
            {
                foreach (string dll in Directory.GetFiles(folder, "*.dll"))
                {
                    Type[] found;
                    try { found = Assembly.LoadFrom(dll).GetTypes(); }
                    catch (BadImageFormatException) { continue; }
                    foreach (Type t in found)
                        if (typeof(Effect).IsAssignableFrom(t) && !t.IsAbstract && t.GetConstructor(Type.EmptyTypes) != null)
                            types.Add(t);
                }
            }
            Dictionary<string, Type> effects = new Dictionary<string, Type>();
            foreach (Type t in types)
                effects[((Effect)Activator.CreateInstance(t)).Name] = t;
            return effects;
        }
    }

    /// <summary>
    /// A config dialog: its token starts from InitialInitToken, is shown through
    /// InitDialogFromToken when the dialog loads, and FinishTokenUpdate refreshes it through
    /// InitTokenFromDialog and tells the host.
    /// </summary>
    public class EffectConfigDialog : Form
    {
        protected EffectConfigToken theEffectToken;

        public event EventHandler EffectTokenChanged;

        public EffectConfigToken EffectToken
        {
            get
            {
                if (theEffectToken == null) InitialInitToken();
                return theEffectToken;
            }
            set
            {
                theEffectToken = (EffectConfigToken)value.Clone();
                if (IsHandleCreated) InitDialogFromToken((EffectConfigToken)theEffectToken.Clone());
            }
        }

        protected virtual void InitialInitToken() { }

        protected virtual void InitDialogFromToken(EffectConfigToken effectToken) { }

        protected virtual void InitTokenFromDialog() { }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            InitDialogFromToken((EffectConfigToken)EffectToken.Clone());
        }

        public void FinishTokenUpdate()
        {
            if (EffectToken == null) return;
            InitTokenFromDialog();
            if (EffectTokenChanged != null) EffectTokenChanged(this, EventArgs.Empty);
        }
    }

    public class PropertyBasedEffectConfigToken : EffectConfigToken
    {
        private readonly PropertyCollection properties;

        public PropertyBasedEffectConfigToken(PropertyCollection props)
        {
            properties = props.Clone();
        }

        public void SetPropertyValue(object propertyName, object newValue)
        {
            properties.Set(propertyName.ToString(), newValue);
        }

        internal object GetPropertyValue(string propertyName)
        {
            return properties.Get(propertyName);
        }

        public override object Clone()
        {
            return new PropertyBasedEffectConfigToken(properties);
        }
    }

    /// <summary>An effect whose settings are a property collection.</summary>
    public abstract class PropertyBasedEffect : Effect
    {
        protected PropertyBasedEffect(string name, string subMenuName)
            : base(name, null, subMenuName, EffectFlags.None) { }

        public abstract PropertyCollection CreatePropertyCollection();
    }

    /// <summary>Blurs with a Gaussian bell whose standard deviation is the set radius.</summary>
    public sealed class GaussianBlurEffect : PropertyBasedEffect
    {
        public enum PropertyNames { Radius }

        public GaussianBlurEffect() : base("Gaussian Blur", SubmenuNames.Blurs) { }

        public override PropertyCollection CreatePropertyCollection()
        {
            return new PropertyCollection(PropertyNames.Radius, 2);
        }

        public override void Render(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs, Rectangle[] rois, int startIndex, int length)
        {
            int r = Convert.ToInt32(((PropertyBasedEffectConfigToken)parameters).GetPropertyValue("Radius"));
            float[] kernel = new float[6 * r + 1];
            for (int i = -3 * r; i <= 3 * r; i++) kernel[i + 3 * r] = (float)Math.Exp(-i * i / (2.0 * r * r));
            Blur.Render(kernel, dstArgs.Surface, srcArgs.Surface, rois, startIndex, length);
        }
    }

    /// <summary>Blurs with an even average over the set radius.</summary>
    public sealed class UnfocusEffect : PropertyBasedEffect
    {
        public enum PropertyNames { Radius }

        public UnfocusEffect() : base("Unfocus", SubmenuNames.Blurs) { }

        public override PropertyCollection CreatePropertyCollection()
        {
            return new PropertyCollection(PropertyNames.Radius, 4);
        }

        public override void Render(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs, Rectangle[] rois, int startIndex, int length)
        {
            int r = Convert.ToInt32(((PropertyBasedEffectConfigToken)parameters).GetPropertyValue("Radius"));
            float[] kernel = new float[2 * r + 1];
            for (int i = 0; i < kernel.Length; i++) kernel[i] = 1;
            Blur.Render(kernel, dstArgs.Surface, srcArgs.Surface, rois, startIndex, length);
        }
    }

    internal static class Blur
    {
        /// <summary>
        /// A separable blur with the kernel, rows then columns, colours weighted by alpha. Reads
        /// around each rectangle from src and writes only inside it.
        /// </summary>
        public static unsafe void Render(float[] kernel, Surface dst, Surface src, Rectangle[] rois, int startIndex, int length)
        {
            int r = kernel.Length / 2;
            for (int i = startIndex; i < startIndex + length; i++)
            {
                Rectangle roi = Rectangle.Intersect(rois[i], Rectangle.Intersect(dst.Bounds, src.Bounds));
                if (roi.IsEmpty) continue;
                int top = Math.Max(0, roi.Top - r), bottom = Math.Min(src.Height, roi.Bottom + r), w = roi.Width;
                float[] rows = new float[(bottom - top) * w * 4];
                for (int y = top; y < bottom; y++)
                {
                    for (int x = roi.Left; x < roi.Right; x++)
                    {
                        float b = 0, g = 0, rr = 0, a = 0, sw = 0;
                        for (int k = Math.Max(-r, -x); k <= r && x + k < src.Width; k++)
                        {
                            ColorBgra c = *src.GetPointAddressUnchecked(x + k, y);
                            float wt = kernel[k + r], wa = wt * c.A;
                            b += wa * c.B; g += wa * c.G; rr += wa * c.R; a += wa; sw += wt;
                        }
                        int o = ((y - top) * w + (x - roi.Left)) * 4;
                        rows[o] = b / sw; rows[o + 1] = g / sw; rows[o + 2] = rr / sw; rows[o + 3] = a / sw;
                    }
                }
                for (int y = roi.Top; y < roi.Bottom; y++)
                {
                    for (int x = roi.Left; x < roi.Right; x++)
                    {
                        float b = 0, g = 0, rr = 0, a = 0, sw = 0;
                        for (int k = Math.Max(-r, top - y); k <= r && y + k < bottom; k++)
                        {
                            int o = ((y + k - top) * w + (x - roi.Left)) * 4;
                            float wt = kernel[k + r];
                            b += wt * rows[o]; g += wt * rows[o + 1]; rr += wt * rows[o + 2]; a += wt * rows[o + 3]; sw += wt;
                        }
                        *dst.GetPointAddressUnchecked(x, y) = a <= 0 ? default(ColorBgra) : ColorBgra.FromBgra(
                            Utility.ClampToByte(b / a + 0.5f), Utility.ClampToByte(g / a + 0.5f),
                            Utility.ClampToByte(rr / a + 0.5f), Utility.ClampToByte(a / sw + 0.5f));
                    }
                }
            }
        }
    }
}
