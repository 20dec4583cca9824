/*
 * Carries the effect's settings to the renderer: hue, saturation and brightness ranges with their
 * on/off flags, tolerance, feather radius, base alpha, and the invert and override switches. Clone
 * copies every field through the protected copy constructor, and since all fields are ints or
 * bools the copy shares nothing with its source.
 */
using PaintDotNet;
using PaintDotNet.Effects;
using PaintDotNet.IndirectUI;
using PaintDotNet.PropertySystem;
using System.Windows.Forms;

namespace ColorToAlpha
{
    public class EffectPluginConfigToken
        : EffectConfigToken
    {
        public int huefrom;
        public int hueto;
        public int satfrom;
        public int satto;
        public int bnessfrom;
        public int bnessto;
        public int Tolerance;
        public int Feather;
        public int BaseAlpha;
        public bool Invert;

        public bool Ovrride;

        public bool Huebox;
        public bool Satbox;
        public bool Bnessbox;

        public bool Loaded;

        /// <summary>
        /// Defaults are hue 0 to 60, saturation 40 to 80 and brightness 0 to 200, with all three
        /// tests on and no tolerance, feather, base alpha, invert or override.
        /// </summary>
        public EffectPluginConfigToken()
        {
            this.huefrom = 0;
            this.hueto = 60;
            this.satfrom = 40;
            this.satto = 80;
            this.bnessfrom = 0;
            this.bnessto = 200;
            this.Tolerance = 0;
            this.Feather = 0;
            this.BaseAlpha = 0;
            this.Invert = false;

            this.Ovrride = false;

            this.Huebox = true;
            this.Satbox = true;
            this.Bnessbox = true;

            this.Loaded = false;
        }

        protected EffectPluginConfigToken(EffectPluginConfigToken copyMe)
            : base(copyMe)
        {
            this.huefrom = copyMe.huefrom;
            this.hueto = copyMe.hueto;
            this.satfrom = copyMe.satfrom;
            this.satto = copyMe.satto;
            this.bnessfrom = copyMe.bnessfrom;
            this.bnessto = copyMe.bnessto;
            this.Tolerance = copyMe.Tolerance;
            this.Feather = copyMe.Feather;
            this.BaseAlpha = copyMe.BaseAlpha;
            this.Invert = copyMe.Invert;

            this.Ovrride = copyMe.Ovrride;

            this.Huebox = copyMe.Huebox;
            this.Satbox = copyMe.Satbox;
            this.Bnessbox = copyMe.Bnessbox;
            this.Loaded = copyMe.Loaded;
        }

        /// <summary>
        /// The renderer casts tokens to this type, so Clone has to return this type, and the copy
        /// constructor must copy any new field too.
        /// </summary>
        public override object Clone()
        {
            return new EffectPluginConfigToken(this);
        }
    }
}
