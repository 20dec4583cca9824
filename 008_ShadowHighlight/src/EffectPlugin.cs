/*
 * Adds a Paint.NET adjustment that lifts shadows and can tone down highlights, each pixel weighted
 * by how bright its blurred surroundings are. Render first has the Gaussian blur write a blurred
 * copy of the source into the destination. It then combines each selected source pixel with the
 * blurred pixel under it and writes the result back over that spot. The blur effect and its
 * properties are built once and reused on every call, and with checkBox2 off the source is copied
 * unchanged.
 */
using System;
using System.Drawing;
using PaintDotNet;
using PaintDotNet.Effects;
using PaintDotNet.PropertySystem;
using ShadowHighlight.Properties;

namespace ShadowHighlight
{
    [EffectCategory(EffectCategory.Adjustment)]
    public class EffectPlugin : Effect
    {
        /// <summary>
        /// Created once in the constructor and reused by every Render call; only its radius changes
        /// per call, taken from the token.
        /// </summary>
        GaussianBlurEffect blurEffect;
        PropertyCollection blurProps;

        public EffectPlugin()
            : base(StaticName, StaticImage, StaticSubMenuName, EffectFlags.Configurable)
        {
            this.blurEffect = new GaussianBlurEffect();
            this.blurProps = this.blurEffect.CreatePropertyCollection();
        }

        public static string StaticName
        {
            get { return "Shadow / Highlight Recovery"; }
        }

        public static Bitmap StaticImage
        {
            get { return new Bitmap(typeof(EffectPlugin), "EffectPluginIcon.png"); }
        }

        public static string StaticSubMenuName
        {
            get { return null; }
        }

        public override EffectConfigDialog CreateConfigDialog()
        {
            return new EffectPluginConfigDialog();
        }

        UnaryPixelOps.Identity Nop = new UnaryPixelOps.Identity();

        public override unsafe void Render(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs, Rectangle[] rois, int startIndex, int length)
        {
            EffectPluginConfigToken token = (EffectPluginConfigToken)parameters;
            PdnRegion SelectionRegion = this.EnvironmentParameters.GetSelection(srcArgs.Bounds);

            int Redvalue = token.Redvalue;
            int Greenvalue = token.Greenvalue;
            int Bluevalue = token.Bluevalue;
            int Highlights = token.Highlights;
            int High_T = token.High_T;
            int Shadows = token.Shadows;
            int Shadows_T = token.Shadows_T;
            int Slevels = token.Slevels;
            int Hsaturation = token.Hsaturation;
            int Ssaturation = token.Ssaturation;
            int Deepshadow = token.Deepshadow;
            bool checkBox2 = token.checkBox2;

            // A fresh blur token over the shared property collection that carries only the radius;
            // the blur then reads srcArgs and writes dstArgs.
            PropertyBasedEffectConfigToken blurParameters = new PropertyBasedEffectConfigToken(this.blurProps);
            blurParameters.SetPropertyValue(GaussianBlurEffect.PropertyNames.Radius, token.Radius);
            blurEffect.SetRenderInfo(blurParameters, dstArgs, srcArgs);

            this.OnSetRenderInfo(blurParameters, dstArgs, srcArgs);

            if (checkBox2 == false)
            {
                this.Nop.Apply(dstArgs.Surface, srcArgs.Surface, rois, startIndex, length);
            }
            else
            {
                // Must run before the loop, because the loop reads each blurred pixel from the
                // destination and then overwrites that same spot.
                blurEffect.Render(rois, startIndex, length);

                for (int i = startIndex; i < startIndex + length; i++)
                {
                    Rectangle roi = rois[i];
                    for (int y = roi.Top; y < roi.Bottom; y++)
                    {
                        ColorBgra* src = srcArgs.Surface.GetPointAddressUnchecked(roi.Left, y);
                        // detail starts at the rectangle's first pixel in this destination row and
                        // advances once per x, so a write through it lands on (x, y).
                        ColorBgra* detail = dstArgs.Surface.GetPointAddressUnchecked(roi.Left, y);
                        ColorBgra srcPixel;
                        ColorBgra dstPixel;
                        for (int x = roi.Left; x < roi.Right; ++x)
                        {
                            dstPixel = dstArgs.Surface[x, y];
                            byte r1 = dstPixel.R; byte g1 = dstPixel.G; byte b1 = dstPixel.B; byte a1 = dstPixel.A;
                            var I = (r1 + g1 + b1) / 3.0f;

                            if (SelectionRegion.IsVisible(x, y))
                            {

                                srcPixel = srcArgs.Surface[x, y];
                                byte r = srcPixel.R; byte g = srcPixel.G; byte b = srcPixel.B;


                                // Most sliders become fractions of 100, Deepshadow becomes tenths,
                                // and Shadows_T is stretched by 1.1, so its default of 100 gives
                                // Bh = 110.
                                float d = Deepshadow / 10.0f;
                                float hl_adj = Highlights / 100.0f;
                                float Bh = Shadows_T * 1.1f;
                                float hl = High_T * 1f;
                                float sh_adj = (Shadows / 100.0f);
                                float hs = Hsaturation / 100.0f;
                                float ss = Ssaturation / 100.0f;
                                // A black blurred pixel (I = 0) counts as grey, so each channel then
                                // weighs its plain weight.
                                float Lr = I == 0 ? Redvalue / 100.0f : r1 * (Redvalue / 100.0f) / I;
                                float Lg = I == 0 ? Greenvalue / 100.0f : g1 * (Greenvalue / 100.0f) / I;
                                float Lb = I == 0 ? Bluevalue / 100.0f : b1 * (Bluevalue / 100.0f) / I;
                                // Background is the source pixel's channel mean, and BG moves it
                                // Slevels percent toward the blurred mean; for example, Background
                                // 40, I 80 and Slevels 75 give BG = 70.
                                float Background = (r + g + b) / 3.0f;
                                var BL = I - Background;
                                var Bl = BL * Slevels / 100.0f;
                                var BG = Background + Bl;
                                // With all three weights at 100, Lr + Lg + Lb = (r1 + g1 + b1) / I
                                // = 3, so L = 1 for any blurred colour; other weights tilt the
                                // strength toward the blurred pixel's stronger channels.
                                var L = (Lr + Lg + Lb) / 3.0f;
                                float ShadowB = 1.0f;
                                float HighlightB = 0.0f;
                                // A positive Shadows picks the lifting branch (HighlightB = 1);
                                // otherwise B is fixed at 2 and only the saturation term l1 is
                                // used.
                                if (Shadows > 0) HighlightB = 1.0f;
                            
                                // d1 is the shadow strength, which falls as BG brightens and is
                                // capped at (d + 1) / 3. With the defaults, T_1 = 0.8 and the cap
                                // is 2, so BG 0 gives 2, BG 20 gives 1.43, and a BG above about
                                // 198 gives 0.
                                float T_1 = 1.0f + (100.0f - Bh) * 2.0f / 100.0f;
                                var x_temp1 = 50.0f / (BG + 10.0f) - 0.3f * T_1;
                                if (x_temp1 < 0.0f) x_temp1 = 0.0f;
                                var d1 = Math.Min((d + 1.0f) / 3.0f, x_temp1);
                                float B0 = 1.0f + d1 * L * sh_adj;
                                float B = HighlightB * B0 + (ShadowB + 1.0f) * (1.0f - HighlightB);
                                // Expanded, k1 = r + (B - 1) * (Background + ss * (r -
                                // Background)). For a grey source of 20 at BG 20 with the
                                // defaults, B = 2.43 and s ≈ 20 + 1.43 * 20 ≈ 48.5.
                                float i11 = r + Background * (B - 1);
                                float j1 = r * B - i11;
                                float k1 = i11 + j1 * ss;
                                // With B = 2 this only pushes r away from the grey mean by ss * d1
                                // * L, without brightening it.
                                float l1 = r + (r - Background) * ss * d1 * L * (B - 1);
                                // s, s2 and s3 are the channels' new values, not ratios to the source
                                // channel, so a zero channel is lifted like any other.
                                var s = k1 * HighlightB + l1 * (1.0f - HighlightB);

                                float i12 = g + Background * (B - 1);
                                float j2 = g * B - i12;
                                float k2 = i12 + j2 * ss;
                                float l2 = g + (g - Background) * ss * d1 * L * (B - 1);
                                var s2 = k2 * HighlightB + l2 * (1.0f - HighlightB);

                                float i13 = b + Background * (B - 1);
                                float j3 = b * B - i13;
                                float k3 = i13 + j3 * ss;
                                float l3 = b + (b - Background) * ss * d1 * L * (B - 1);
                                var s3 = k3 * HighlightB + l3 * (1.0f - HighlightB);


                                // d2 is the highlight strength, the mirror of d1 measured from
                                // white; with High_T 20, T_2 = 2.6 and d2 stays 0 until BG passes
                                // about 201.
                                float T_2 = 1.0f + (100.0f - hl) * 2.0f / 100.0f;
                                var x_temp2 = 50.0f / (255.0f - BG + 10.0f) - 0.3f * T_2;
                                if (x_temp2 < 0.0f) x_temp2 = 0.0f;
                                var d2 = Math.Min((d + 1.0f) / 3.0f, x_temp2);
                                float HC = 1.0f + d2 * ShadowB * L * hl_adj;

                                float Hl = 255.0f - Background;
                                // HCx = (255 - Background) * (HC - 1), which is zero when
                                // Highlights is 0.
                                float HCx = Hl * HC - Hl;

                                // With Hsaturation 0, C1 = 1 - HCx / Background. For example,
                                // Background and BG 230 with Highlights 100 give d2 ≈ 0.649, HCx ≈
                                // 16.2 and C1 ≈ 0.93, so 230 becomes about 214.
                                float A1 = Background - (Background - s) * hs * d2 * L;
                                float B1 = HCx + Background - A1;
                                // C1 divides by A1, which is zero in a black area; the highlight step
                                // then leaves the channel as it is.
                                float C1 = A1 == 0 ? 1.0f : 1.0f - B1 / A1;

                                float A2 = Background - (Background - s2) * hs * d2 * L;
                                float B2 = HCx + Background - A2;
                                float C2 = A2 == 0 ? 1.0f : 1.0f - B2 / A2;

                                float A3 = Background - (Background - s3) * hs * d2 * L;
                                float B3 = HCx + Background - A3;
                                float C3 = A3 == 0 ? 1.0f : 1.0f - B3 / A3;

                                var Sw = s * C1;
                                var Sw2 = s2 * C2;
                                var Sw3 = s3 * C3;

                                // The lift and highlight factors can push values outside 0 to 255,
                                // so each result is clamped to a byte.
                                byte nR = Utility.ClampToByte(Sw);
                                byte nG = Utility.ClampToByte(Sw2);
                                byte nB = Utility.ClampToByte(Sw3);

                                srcPixel = ColorBgra.FromBgra(nB, nG, nR, a1);
           
                                *detail = srcPixel;
                            }
                            src++;
                            detail++;
                        }
                    }
                }
            }
        }
    }
}
