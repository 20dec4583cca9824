/*
 * A Paint.NET adjustment effect that lowers the alpha of pixels whose hue, saturation and
 * brightness fall inside chosen ranges, while keeping their colour. Render has two paths. With
 * Feather at zero it scores each pixel against the ranges and writes its alpha directly. With
 * Feather above zero it first calls RenderAlpha to draw a grey mask of those scores over the whole
 * selection into a private surface. A Gaussian blur of radius Feather then reads that mask into
 * the destination, and each pixel takes its alpha from the blurred red channel. OnSetRenderInfo
 * sets the blur radius and flags the mask for a rebuild.
 */
using System;
using System.Drawing;
using PaintDotNet;
using PaintDotNet.Effects;
using PaintDotNet.IndirectUI;
using PaintDotNet.PropertySystem;
using System.Windows.Forms;

namespace ColorToAlpha
{
    /// <summary>
    /// Keeps mask and blur state across Render calls. The mask is rebuilt after OnSetRenderInfo
    /// sets changed, and all threads rendering the same run share it.
    /// </summary>
    [EffectCategory(EffectCategory.Adjustment)]
    public class EffectPlugin
        : Effect
    {
        public static string StaticName
        {
            get
            {
                return "Color to Alpha";
            }
        }

        public static Bitmap StaticImage
        {
            get
            {
                // Loads the icon from a resource embedded in the assembly, named relative to the
                // namespace of EffectPlugin. A new Bitmap is made on every read.
                return new Bitmap(typeof(EffectPlugin), "EffectPluginIcon.png");
            }
        }

        public static string StaticSubMenuName
        {
            get
            {
                // No submenu name is passed to the base constructor.
                return null;
            }
        }

        /// <summary>
        /// Blurs the mask. It is also the lock object that guards tempSurface, temp and changed in
        /// Render.
        /// </summary>
        GaussianBlurEffect blurEffect;
        /// <summary>
        /// Blur settings built in OnSetRenderInfo with Radius set to Feather. They are handed to
        /// blurEffect when the mask is built.
        /// </summary>
        PropertyBasedEffectConfigToken blurToken;

        /// <summary>
        /// Greyscale mask the size of the source, drawn by RenderAlpha with R = G = B = alpha score
        /// and A = 255. It stays null until the first feathered Render.
        /// </summary>
        Surface tempSurface;
        /// <summary>
        /// Wraps tempSurface as the source the blur reads from.
        /// </summary>
        RenderArgs temp;
        /// <summary>
        /// Set by OnSetRenderInfo and cleared once the mask is rebuilt. While it is true, the next
        /// feathered Render discards the old mask.
        /// </summary>
        bool changed;

        public EffectPlugin()
            : base(StaticName, StaticImage, StaticSubMenuName, EffectFlags.Configurable)
        {
            // Created once per plugin instance and reused. Only its render info changes between
            // runs.
            blurEffect = new GaussianBlurEffect();
        }

        public override EffectConfigDialog CreateConfigDialog()
        {
            // Render and OnSetRenderInfo cast the token to EffectPluginConfigToken, so the
            // dialog's token has to be of that type or the cast throws.
            return new ColorToAlpha();
        }

        protected override void OnSetRenderInfo(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs)
        {
            // New settings make the mask stale, so the next feathered Render rebuilds it instead
            // of reusing one drawn with the old ranges.
            changed = true;
            EffectPluginConfigToken parms = (EffectPluginConfigToken)parameters;

            // A fresh property collection starts from default blur settings. Only Radius is
            // changed, so Feather is the blur radius.
            PropertyCollection pc = blurEffect.CreatePropertyCollection();
            blurToken = new PropertyBasedEffectConfigToken(pc);
            blurToken.SetPropertyValue(GaussianBlurEffect.PropertyNames.Radius, parms.Feather);

            base.OnSetRenderInfo(parameters, dstArgs, srcArgs);
        }

        /// <summary>
        /// Paint.NET calls this for slices of rois, possibly on several threads. Apart from the
        /// shared mask build, each call writes only rois[startIndex] through rois[startIndex +
        /// length - 1] of the destination.
        /// </summary>
        public unsafe override void Render(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs, Rectangle[] rois, int startIndex, int length)
        {
            EffectPluginConfigToken token = (EffectPluginConfigToken)parameters;
            int feather = token.Feather;
            bool invert = token.Invert;
            int baseAlpha = token.BaseAlpha;

            // Feather above zero takes the mask-and-blur path. Zero or less scores pixels directly
            // in the else branch.
            if (feather > 0)
            {
                // Selection clipped to the source bounds. It decides which scans the mask covers
                // and which pixels are written back.
                PdnRegion pdnRegion = EnvironmentParameters.GetSelection(srcArgs.Bounds);
                // The mask covers the whole selection and is built once, on the first Render call
                // after the settings change. Later calls for other rectangles only blur and
                // composite from it. Render runs on several threads at once, so the others wait
                // here until the first has built it.
                lock (blurEffect)
                {
                    // changed is read under the lock, so only the first thread after a settings
                    // change disposes the old mask. The rest then find tempSurface set and changed
                    // false.
                    if (changed && tempSurface != null)
                    {
                        tempSurface.Dispose();
                        tempSurface = null;
                    }
                    if (tempSurface == null)
                    {
                        // The mask is drawn over every scan of the selection, not just this call's
                        // rois, because the blur reads neighbouring mask pixels that may lie in
                        // other calls' rectangles.
                        Rectangle[] srcRects = pdnRegion.GetRegionScansInt();
                        tempSurface = new Surface(srcArgs.Size);
                        temp = new RenderArgs(tempSurface);

                        // Given the whole token, so the mask uses the same ranges and tolerance as
                        // the unfeathered path.
                        RenderAlpha(parameters, tempSurface, srcArgs, srcRects, 0, srcRects.Length);
                        changed = false;
                        // The blur reads from temp and writes into the destination. Afterwards the
                        // destination holds the blurred mask, not the image.
                        blurEffect.SetRenderInfo(blurToken, dstArgs, temp);
                    }
                }
                // Runs outside the lock: each thread blurs only its own rectangles, and the loop
                // below then puts the source colour back under the blurred alpha.
                blurEffect.Render(rois, startIndex, length);
                for (int i = startIndex; i < (startIndex + length); i++)
                {
                    Rectangle rect = rois[i];
                    for (int y = rect.Top; y < rect.Bottom; y++)
                    {
                        ColorBgra* dstPtr = dstArgs.Surface.GetPointAddressUnchecked(rect.Left, y);
                        for (int x = rect.Left; x < rect.Right; x++)
                        {
                            // The blurred mask is grey, so one channel is enough for the alpha
                            // score. The colour is then read from the source pixel.
                            ColorBgra col = dstArgs.Surface[x, y];

                            byte a = col.R;
                            col = srcArgs.Surface[x, y];
                            byte r = col.R;
                            byte g = col.G;
                            byte b = col.B;
                            byte ba = (byte)baseAlpha;
                            // BaseAlpha acts as a floor: with BaseAlpha 50, a mask value of 20
                            // becomes 50 while 200 stays 200. The floor comes before inverting, so
                            // inverted output is instead capped at 255 - BaseAlpha.
                            if (ba > 0)
                            {
                                if (a < ba) a = ba;
                            }
                            if (invert)
                            {
                                a = (byte)(255 - a);
                            }

                            // dstPtr is used only for the write and moves on at every pixel.
                            // Colour is read again through the x, y indexers.
                            if (pdnRegion.IsVisible(x, y))
                            {
                                // The channels are already bytes, so these clamps leave them
                                // unchanged.
                                byte newR = Utility.ClampToByte(r);
                                byte newG = Utility.ClampToByte(g);
                                byte newB = Utility.ClampToByte(b);
                                byte newA = Utility.ClampToByte(a);
                                col = ColorBgra.FromBgra(newB, newG, newR, newA);
                                *dstPtr = col;
                            }
                            ++dstPtr;
                        }
                    }
                }
            }
            else
            {
                // Same scoring as RenderAlpha, but here the score scales the source alpha and the
                // pixel keeps its colour. Unlike RenderAlpha, BaseAlpha is used without adding
                // one.
                int huefrom = token.huefrom;
                int hueto = token.hueto;
                int satfrom = token.satfrom;
                int satto = token.satto;
                int bnessfrom = token.bnessfrom;
                int bnessto = token.bnessto;
                int Tolerance = token.Tolerance;
                bool huebox = token.Huebox;
                bool satbox = token.Satbox;
                bool bnessbox = token.Bnessbox;

                bool ovrride = token.Ovrride;

                // Every pixel is scored from scratch, including the per-range setup, so results do
                // not depend on how rectangles are split among calls.
                for (int i = startIndex; i < (startIndex + length); i++)
                {
                    Rectangle rect = rois[i];
                    for (int y = rect.Top; y < rect.Bottom; y++)
                    {
                        ColorBgra* srcPtr = srcArgs.Surface.GetPointAddressUnchecked(rect.Left, y);
                        ColorBgra* dstPtr = dstArgs.Surface.GetPointAddressUnchecked(rect.Left, y);

                        for (int x = rect.Left; x < rect.Right; x++)
                        {
                            ColorBgra srcRgb = srcArgs.Surface[x, y];
                            ColorBgra col = dstArgs.Surface[x, y];
                            byte srcR = srcRgb.R;
                            byte srcG = srcRgb.G;
                            byte srcB = srcRgb.B;
                            byte srcA = srcRgb.A;

                            // 1 - BaseAlpha / 255, which is 1 for BaseAlpha 0 and 0 for BaseAlpha
                            // 255. It scales how fast alpha rises outside a range, and 1 -
                            // newBaseAlpha is the lowest alpha factor.
                            float newBaseAlpha = 1f - baseAlpha / 255f;
                            // Hue is compared in degrees. Saturation is compared on the HsvColor
                            // scale, which is multiplied by 255 / 100 below to reach the tolerance
                            // scale. Brightness is the intensity byte, 0 to 255.
                            HsvColor hsv = HsvColor.FromColor(srcRgb.ToColor());
                            int srcHue = hsv.Hue;
                            int srcSat = hsv.Saturation;
                            int srcLuma = srcRgb.GetIntensityByte();
                            // Hue bounds are capped at 359, the highest hue compared.
                            if (huefrom > 359) huefrom = 359;
                            if (hueto > 359) hueto = 359;
                            // A range with hueto below huefrom wraps through 0: from 300 to 60
                            // gives -240 + 360 = 120 degrees.
                            double hueRange = hueto - huefrom;
                            if (hueto < huefrom)
                            {
                                hueRange = hueRange + 360;
                            }
                            double tolNew = Tolerance;
                            // The hue tolerance is capped at half of the hue arc outside the
                            // range, on the 0 to 255 tolerance scale, so the falloffs from the two
                            // bounds cannot cross. For 0 to 60 the cap is 150 * 255 / 360 =
                            // 106.25.
                            if (Tolerance > (((360 - hueRange) / 2) * 255 / 360))
                            {
                                tolNew = ((360 - hueRange) / 2) * 255 / 360;
                            }
                            // cc3 is 1 for a wrapped range and 0 otherwise. d is huefrom - hueto,
                            // u1 keeps only its positive part divided by 360 (always below 1), and
                            // Ceiling turns any positive value into 1.
                            double d = -(hueto - huefrom);
                            double u1 = (d + Math.Abs(d)) / 2 / 360;
                            double cc3 = Math.Ceiling(u1);
                            // For a wrapped range, hues are turned by 360 - huefrom so that
                            // huefrom lands on 0. With 300 to 60 the shift is 60, hue 350 becomes
                            // 50, and the range becomes 0 to 120.
                            int hueOverlap = (int)((360 - huefrom) * cc3);
                            int newSrcHue = srcHue + hueOverlap;
                            while (newSrcHue > 359)
                            {
                                newSrcHue = newSrcHue - 360;
                            }
                            double firstRange = 360 - huefrom;
                            double secondRange = 360 - hueto;
                            double srcRange = 360 - srcHue;
                            //RANGE
                            double g1 = hueto + hueOverlap - newSrcHue + 1 - .1;
                            double g2 = (g1 + Math.Abs(g1)) / 2 / g1;
                            // For a plain range, r10 is hueto - srcHue + 0.9 and r8 is srcHue -
                            // huefrom + 0.9. For a wrapped range the cc3 terms swap them, because
                            // firstRange - srcRange reduces to srcHue - huefrom and srcRange -
                            // secondRange reduces to hueto - srcHue.
                            double r10 = (hueto - srcHue + 1 - .1) * (1 - cc3) + (firstRange - srcRange + 1 - .1) * cc3;
                            double r11 = (r10 + Math.Abs(r10)) / 2 / r10;
                            double r8 = (srcHue - huefrom + 1 - .1) * (1 - cc3) + (srcRange - secondRange + 1 - .1) * cc3;
                            double r9 = (r8 + Math.Abs(r8)) / 2 / r8;
                            // 1 inside the hue range and 0 outside. A wrapped range uses the
                            // turned test g2; a plain range uses both bound steps.
                            double hueCheckValue = g2 * cc3 + r11 * r9 * (1 - cc3);
                            // Saturation and brightness use the same steps without wrapping. g19
                            // is 1 inside the saturation range and g33 is 1 inside the brightness
                            // range.
                            double g3 = satto - srcSat + 1 - .1;
                            double g4 = (g3 + Math.Abs(g3)) / 2 / g3;
                            double r12 = srcSat - satfrom + 1 - .1;
                            double r13 = (r12 + Math.Abs(r12)) / 2 / r12;
                            double g5 = bnessto - srcLuma + 1 - .1;
                            double g6 = (g5 + Math.Abs(g5)) / 2 / g5;
                            double r15 = srcLuma - bnessfrom + 1 - .1;
                            double r16 = (r15 + Math.Abs(r15)) / 2 / r15;
                            double g19 = g4 * r13;
                            double g33 = g6 * r16;
                            // Ends at 1 for a pixel that passes every enabled test and falls
                            // towards 0 with distance past a bound. Each enabled test multiplies
                            // in, and with no test enabled it stays 1.
                            double multiplier = 1;
                            //Hue
                            if (huebox)
                            {
                                double huehard = hueCheckValue;
                                // Distance past the hueto side in tolerance units, 255 per 360
                                // degrees. The next two checks measure it the other way round the
                                // circle when adding the tolerance in degrees would pass 359 or
                                // drop below 0.
                                double g7 = r10 * 255 / 360;
                                if (r10 - 1 + .1 + tolNew * 360 / 255 > 359)
                                {
                                    g7 = (r10 - 1 + .1 - 360) * 255 / 360;
                                }
                                if (r10 - 1 + .1 + tolNew * 360 / 255 < 0)
                                {
                                    g7 = (r10 - 1 + .1 + 360) * 255 / 360;
                                }
                                // g9 is 1 when the pixel lies beyond this bound. In that case g12
                                // falls linearly: 1 - distance / tolerance when newBaseAlpha is 1,
                                // which is 0 at the tolerance and negative past it. Otherwise g12
                                // is the hard in-range value. The + .01 avoids dividing by zero
                                // when Tolerance is 0.
                                double g9 = (-g7 + Math.Abs(-g7)) / 2 / -g7;
                                double g10 = -g7 / (tolNew + .01);
                                double g11 = 1 - g10 * newBaseAlpha;
                                double g12 = g9 * g11 + huehard * (1 - g9);

                                // The same test against the huefrom side.
                                double g13 = r8 * 255 / 360;
                                if (r8 - 1 + .1 + tolNew * 360 / 255 > 359)
                                {
                                    g13 = (r8 - 1 + .1 - 360) * 255 / 360;
                                }
                                if (r8 - 1 + .1 + tolNew * 360 / 255 < 0)
                                {
                                    g13 = (r8 - 1 + .1 + 360) * 255 / 360;
                                }
                                double g15 = (-g13 + Math.Abs(-g13)) / 2 / -g13;
                                double g16 = -g13 / (tolNew + .01);
                                double g17 = 1 - g16 * newBaseAlpha;
                                double g18 = g17 * g15 + huehard * (1 - g15);

                                // Inside the range both sides give 1. A pixel outside takes the
                                // falloff from the side it has passed, or 0 from the other side
                                // once that falloff turns negative.
                                double hueSoft = Math.Max(g12, g18);
                                multiplier = hueSoft;
                            }
                            //Sat
                            if (satbox)
                            {
                                // Saturation is multiplied by 255 / 100 to reach the tolerance
                                // scale, and the full Tolerance is used, not the hue cap. With
                                // satto 80, Tolerance 50, BaseAlpha 0 and srcSat 90: g3 = -9.1,
                                // r17 = -23.2 and g24 = 1 - 23.2 / 50.01 = 0.536. g30 is 0, so
                                // satSoft is 0.536 times the hue result.
                                double r17 = g3 * 255 / 100;
                                double g21 = (-r17 + Math.Abs(-r17)) / 2 / -r17;
                                double g22 = -r17 / (Tolerance + .01);
                                double g23 = 1 - g22 * newBaseAlpha;
                                double g24 = g23 * g21 + g19 * (1 - g21);
                                double r18 = r12 * 255 / 100;
                                double g27 = (-r18 + Math.Abs(-r18)) / 2 / -r18;
                                double g28 = -r18 / (Tolerance + .01);
                                double g29 = 1 - g28 * newBaseAlpha;
                                double g30 = g29 * g27 + g19 * (1 - g27);

                                double satSoft = Math.Max(g24, g30) * multiplier;
                                multiplier = satSoft;
                            }//End SatBox

                            //BEGIN B
                            if (bnessbox)
                            {
                                // Brightness uses the same falloff without scaling, since the
                                // intensity byte is already on the 0 to 255 tolerance scale.
                                double g35 = (-g5 + Math.Abs(-g5)) / 2 / -g5;
                                double g36 = -g5 / (Tolerance + .01);
                                double g37 = 1 - g36 * newBaseAlpha;
                                double g38 = g37 * g35 + g33 * (1 - g35);
                                double g41 = (-r15 + Math.Abs(-r15)) / 2 / -r15;
                                double g42 = -r15 / (Tolerance + .01);
                                double g43 = 1 - g42 * newBaseAlpha;
                                double g44 = g43 * g41 + g33 * (1 - g41);

                                double bnessSoft = Math.Max(g38, g44) * multiplier;
                                multiplier = bnessSoft;
                            }//END B

                            // The checks give 1 for a pixel inside the ranges, so it is turned
                            // round: in the ranges multiplier is then 0, rising to 1 beyond the
                            // tolerance. Ceiling marks the 0 case, and 1 - newBaseAlpha is added
                            // there. The clamp then keeps alpha at or above BaseAlpha / 255 of the
                            // source.
                            multiplier = 1 - multiplier;
                            double multiplierMod = Math.Ceiling(multiplier);
                            double multiplierInverse = multiplier + (1f - newBaseAlpha) * (1 - multiplierMod);
                            if (multiplierInverse < 1f - newBaseAlpha)
                            {
                                multiplierInverse = 1f - newBaseAlpha;
                            }

                            // Override scores every pixel as if fully opaque, so the alpha factor
                            // alone sets the result.
                            if (ovrride)
                            {
                                srcA = 255;
                            }
                            // Continuing the saturation example, with the hue in range and srcA
                            // 255: multiplier is 1 - 0.536 = 0.464, Ceiling gives 1 so nothing is
                            // added, and aa = 255 * 0.464 = 118.3.
                            double aa = srcA * multiplierInverse;
                            byte ba = (byte)baseAlpha;
                            if (ba > 0)
                            {
                                if (aa < ba) aa = ba;
                            }
                            // Invert comes after the floor, as in the feathered path.
                            if (invert)
                            {
                                aa = 255 - aa;
                            }

                            byte newR = Utility.ClampToByte(srcR);
                            byte newG = Utility.ClampToByte(srcG);
                            byte newB = Utility.ClampToByte(srcB);
                            byte newA = Utility.ClampToByte(aa);
                            col = ColorBgra.FromBgra(newB, newG, newR, newA);
                            *dstPtr = col;
                            ++dstPtr;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Draws the mask for the feathered path. For each pixel of rois it scores the source as
        /// the unfeathered path does, then writes the resulting alpha into surface at the same
        /// coordinates as a grey level R = G = B with A = 255. Render calls it once with every
        /// selection scan.
        /// </summary>
        private unsafe void RenderAlpha(EffectConfigToken parameters, Surface surface, RenderArgs srcArgs, Rectangle[] rois, int startIndex, int length)
        {
            EffectPluginConfigToken token = (EffectPluginConfigToken)parameters;
            int huefrom = token.huefrom;
            int hueto = token.hueto;
            int satfrom = token.satfrom;
            int satto = token.satto;
            int bnessfrom = token.bnessfrom;
            int bnessto = token.bnessto;
            int Tolerance = token.Tolerance;
            int baseAlpha = token.BaseAlpha;
            // Here the floor is (BaseAlpha + 1) / 255 of the source alpha. With BaseAlpha 0,
            // newBaseAlpha is 254 / 255, so an opaque pixel's grey level never drops below 1.
            baseAlpha++;
            bool huebox = token.Huebox;
            bool satbox = token.Satbox;
            bool bnessbox = token.Bnessbox;

            bool ovrride = token.Ovrride;

            for (int i = startIndex; i < (startIndex + length); i++)
            {
                Rectangle rect = rois[i];
                for (int y = rect.Top; y < rect.Bottom; y++)
                {
                    ColorBgra* dstPtr = surface.GetPointAddressUnchecked(rect.Left, y);
                    for (int x = rect.Left; x < rect.Right; x++)
                    {
                        ColorBgra srcRgb = srcArgs.Surface[x, y];
                        byte srcA = srcRgb.A;

                        float newBaseAlpha = 1f - baseAlpha / 255f;
                        HsvColor hsv = HsvColor.FromColor(srcRgb.ToColor());
                        int srcHue = hsv.Hue;
                        int srcSat = hsv.Saturation;
                        int srcLuma = srcRgb.GetIntensityByte();

                        // This scoring matches the unfeathered branch of Render step for step. A
                        // change to one has to be made to both, or feathered and unfeathered
                        // results will differ.
                        if (huefrom > 359) huefrom = 359;
                        if (hueto > 359) hueto = 359;
                        double hueRange = hueto - huefrom;
                        if (hueto < huefrom)
                        {
                            hueRange = hueRange + 360;
                        }
                        double tolNew = Tolerance;
                        if (Tolerance > (((360 - hueRange) / 2) * 255 / 360))
                        {
                            tolNew = ((360 - hueRange) / 2) * 255 / 360;
                        }
                        double d = -(hueto - huefrom);
                        double u1 = (d + Math.Abs(d)) / 2 / 360;
                        double cc3 = Math.Ceiling(u1);
                        int hueOverlap = (int)((360 - huefrom) * cc3);
                        int newSrcHue = srcHue + hueOverlap;
                        while (newSrcHue > 359)
                        {
                            newSrcHue = newSrcHue - 360;
                        }
                        double firstRange = 360 - huefrom;
                        double secondRange = 360 - hueto;
                        double srcRange = 360 - srcHue;
                        //RANGE
                        double g1 = hueto + hueOverlap - newSrcHue + 1 - .1;
                        double g2 = (g1 + Math.Abs(g1)) / 2 / g1;
                        double r10 = (hueto - srcHue + 1 - .1) * (1 - cc3) + (firstRange - srcRange + 1 - .1) * cc3;
                        double r11 = (r10 + Math.Abs(r10)) / 2 / r10;
                        double r8 = (srcHue - huefrom + 1 - .1) * (1 - cc3) + (srcRange - secondRange + 1 - .1) * cc3;
                        double r9 = (r8 + Math.Abs(r8)) / 2 / r8;
                        double hueCheckValue = g2 * cc3 + r11 * r9 * (1 - cc3);
                        double g3 = satto - srcSat + 1 - .1;
                        double g4 = (g3 + Math.Abs(g3)) / 2 / g3;
                        double r12 = srcSat - satfrom + 1 - .1;
                        double r13 = (r12 + Math.Abs(r12)) / 2 / r12;
                        double g5 = bnessto - srcLuma + 1 - .1;
                        double g6 = (g5 + Math.Abs(g5)) / 2 / g5;
                        double r15 = srcLuma - bnessfrom + 1 - .1;
                        double r16 = (r15 + Math.Abs(r15)) / 2 / r15;
                        double g19 = g4 * r13;
                        double g33 = g6 * r16;
                        double multiplier = 1;
                        //Hue
                        if (huebox)
                        {
                            double huehard = hueCheckValue;
                            double g7 = r10 * 255 / 360;
                            if (r10 - 1 + .1 + tolNew * 360 / 255 > 359)
                            {
                                g7 = (r10 - 1 + .1 - 360) * 255 / 360;
                            }
                            if (r10 - 1 + .1 + tolNew * 360 / 255 < 0)
                            {
                                g7 = (r10 - 1 + .1 + 360) * 255 / 360;
                            }
                            double g9 = (-g7 + Math.Abs(-g7)) / 2 / -g7;
                            double g10 = -g7 / (tolNew + .01);
                            double g11 = 1 - g10 * newBaseAlpha;
                            double g12 = g9 * g11 + huehard * (1 - g9);

                            double g13 = r8 * 255 / 360;
                            if (r8 - 1 + .1 + tolNew * 360 / 255 > 359)
                            {
                                g13 = (r8 - 1 + .1 - 360) * 255 / 360;
                            }
                            if (r8 - 1 + .1 + tolNew * 360 / 255 < 0)
                            {
                                g13 = (r8 - 1 + .1 + 360) * 255 / 360;
                            }
                            double g15 = (-g13 + Math.Abs(-g13)) / 2 / -g13;
                            double g16 = -g13 / (tolNew + .01);
                            double g17 = 1 - g16 * newBaseAlpha;
                            double g18 = g17 * g15 + huehard * (1 - g15);

                            double hueSoft = Math.Max(g12, g18);
                            multiplier = hueSoft;
                        }
                        //Sat
                        if (satbox)
                        {
                            double r17 = g3 * 255 / 100;
                            double g21 = (-r17 + Math.Abs(-r17)) / 2 / -r17;
                            double g22 = -r17 / (Tolerance + .01);
                            double g23 = 1 - g22 * newBaseAlpha;
                            double g24 = g23 * g21 + g19 * (1 - g21);
                            double r18 = r12 * 255 / 100;
                            double g27 = (-r18 + Math.Abs(-r18)) / 2 / -r18;
                            double g28 = -r18 / (Tolerance + .01);
                            double g29 = 1 - g28 * newBaseAlpha;
                            double g30 = g29 * g27 + g19 * (1 - g27);

                            double satSoft = Math.Max(g24, g30) * multiplier;
                            multiplier = satSoft;
                        }//End SatBox

                        //BEGIN B
                        if (bnessbox)
                        {
                            double g35 = (-g5 + Math.Abs(-g5)) / 2 / -g5;
                            double g36 = -g5 / (Tolerance + .01);
                            double g37 = 1 - g36 * newBaseAlpha;
                            double g38 = g37 * g35 + g33 * (1 - g35);
                            double g41 = (-r15 + Math.Abs(-r15)) / 2 / -r15;
                            double g42 = -r15 / (Tolerance + .01);
                            double g43 = 1 - g42 * newBaseAlpha;
                            double g44 = g43 * g41 + g33 * (1 - g41);

                            double bnessSoft = Math.Max(g38, g44) * multiplier;
                            multiplier = bnessSoft;
                        }//END B

                        // Same inversion and floor as in Render, except that the floor is
                        // (BaseAlpha + 1) / 255.
                        multiplier = 1 - multiplier;
                        double multiplierMod = Math.Ceiling(multiplier);
                        double multiplierInverse = multiplier + (1 - newBaseAlpha) * (1 - multiplierMod);
                        if (multiplierInverse < 1f - newBaseAlpha)
                        {
                            multiplierInverse = 1f - newBaseAlpha;
                        }

                        if (ovrride)
                        {
                            srcA = 255;
                        }
                        // The grey level is the alpha score times the source alpha; with Override
                        // it is the score times 255.
                        double a = srcA * multiplierInverse;
                        byte b = Utility.ClampToByte(a);
                        byte g = Utility.ClampToByte(a);
                        byte r = Utility.ClampToByte(a);
                        // Mask pixels are opaque: the score lives in the colour channels, and
                        // Render reads the red one after the blur.
                        byte alph = Utility.ClampToByte(255);
                        ColorBgra col = ColorBgra.FromBgra(b, g, r, alph);
                        *dstPtr = col;
                        ++dstPtr;
                    }
                }
            }
        }
    }
}
