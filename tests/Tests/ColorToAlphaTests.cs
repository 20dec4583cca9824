/*
 * Checks the ColorToAlpha effect through its own dialog. Each test opens the dialog on a new
 * EffectPlugin, sets controls by field name and renders a picture of orange, blue and magenta
 * columns with the dialog's current token. Alphas samples the middle of each column, at x = 5, 30
 * and 50, so one array shows which colours turned transparent. The last test renders one token
 * once on a single thread and again in 16 bands on 16 threads, and requires identical pixels.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using ColorToAlpha;
using PaintDotNet;
using PaintDotNet.Effects;
using Xunit;

namespace Tests
{
    public class ColorToAlphaTests
    {
        /// <summary>
        /// By the usual RGB-to-hue formula these hues are about 26 degrees for orange, 228 for blue
        /// and 321 for magenta, which is what the hue-range checks below fit.
        /// </summary>
        static readonly Color Orange = Color.FromArgb(230, 150, 90);
        static readonly Color Blue = Color.FromArgb(50, 80, 200);
        static readonly Color Magenta = Color.FromArgb(200, 60, 150);

        // Orange, blue and magenta columns, 20 pixels wide each.
        static Surface Picture()
        {
            return Ui.Picture(60, 10, (x, y) => x < 20 ? Orange : x < 40 ? Blue : Magenta);
        }

        static byte[] Alphas(EffectPlugin effect, ColorToAlpha.ColorToAlpha dialog)
        {
            Surface dst = Ui.Render(effect, dialog.EffectToken, Picture());
            // Each sample is at least 10 pixels from any column edge, out of reach of a feather of
            // 3.
            return new[] { dst[5, 5].A, dst[30, 5].A, dst[50, 5].A };
        }

        static void Set(ColorToAlpha.ColorToAlpha dialog, string name, int value)
        {
            Ui.Field<NumericUpDown>(dialog, name).Value = value;
        }

        [Fact]
        public void TheDialogsRangesInvertAndFeatherDecideWhatTurnsTransparent()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = (ColorToAlpha.ColorToAlpha)Ui.OpenDialog(effect);

            // With the dialog's starting values only orange turns transparent.
            Assert.Equal(new byte[] { 0, 255, 255 }, Alphas(effect, dialog));

            Set(dialog, "huefrom", 200);
            Set(dialog, "hueto", 250);
            // 200 to 250 holds only blue's hue, so only blue clears.
            Assert.Equal(new byte[] { 255, 0, 255 }, Alphas(effect, dialog));

            Ui.Field<CheckBox>(dialog, "Invert").Checked = true;
            // Invert keeps the same range but clears everything outside it.
            Assert.Equal(new byte[] { 0, 255, 0 }, Alphas(effect, dialog));

            Ui.Field<CheckBox>(dialog, "Invert").Checked = false;
            Set(dialog, "Feather", 3);
            Surface dst = Ui.Render(effect, dialog.EffectToken, Picture());
            Assert.True(dst[2, 5].A > 250 && dst[30, 5].A < 5, "away from the edge the mask holds");
            // x = 19 is the last orange column, right beside the transparent blue, so feathering
            // leaves it partly transparent.
            Assert.InRange(dst[19, 5].A, 20, 235);
            // Feathering changes only alpha: the edge pixel keeps orange's red.
            Assert.Equal(Orange.R, dst[19, 5].R);
            dialog.Close();
        }

        [Fact]
        public void AHueRangeFromAboveToWrapsPastZero()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = (ColorToAlpha.ColorToAlpha)Ui.OpenDialog(effect);
            // Going from 300 round through 0 to 60 takes in magenta (321) and orange (26) but not
            // blue (228).
            Set(dialog, "huefrom", 300);
            Set(dialog, "hueto", 60);
            Assert.Equal(new byte[] { 0, 255, 0 }, Alphas(effect, dialog));
            dialog.Close();
        }

        [Fact]
        public void WithFeatherEachSelectedPixelStaysInItsColumn()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = (ColorToAlpha.ColorToAlpha)Ui.OpenDialog(effect);
            Set(dialog, "Feather", 3);
            // Only x 30 to 59 is selected: half of the blue column and all of the magenta one.
            Ui.Select(effect, new Rectangle(30, 0, 30, 10));
            Surface dst = Ui.Render(effect, dialog.EffectToken, Picture());
            dialog.Close();
            // Magenta lies outside the range, so even with a selection and a feather it must come
            // out exactly unchanged, not mixed with pixels from another column.
            Assert.Equal(Magenta.ToArgb(), dst[50, 5].ToColor().ToArgb());
        }

        [Fact]
        public void WithFeatherSeveralThreadsAtOnceRenderWhatOneDoes()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = (ColorToAlpha.ColorToAlpha)Ui.OpenDialog(effect);
            Set(dialog, "Feather", 3);
            EffectConfigToken token = dialog.EffectToken;
            dialog.Close();
            // 160 rows, so 16 bands of 10 rows cover the picture exactly.
            Surface src = Ui.Picture(60, 160, (x, y) => x < 20 ? Orange : x < 40 ? Blue : Magenta);
            Surface one = Ui.Render(effect, token, src);

            Surface many = new Surface(src.Size);
            RenderArgs dstArgs = new RenderArgs(many), srcArgs = new RenderArgs(src);
            // Render info is set once, and every thread then shares the same token and argument
            // objects.
            effect.SetRenderInfo(token, dstArgs, srcArgs);
            Exception error = null;
            Thread[] threads = new Thread[16];
            for (int t = 0; t < threads.Length; t++)
            {
                // Band t covers rows 10t to 10t + 9; each thread renders only its one rectangle
                // (start index 0, length 1).
                Rectangle[] band = { new Rectangle(0, t * 10, 60, 10) };
                threads[t] = new Thread(() =>
                {
                    // Only the last exception thrown is kept; any one of them fails the test.
                    try { effect.Render(token, dstArgs, srcArgs, band, 0, 1); }
                    catch (Exception e) { error = e; }
                });
            }
            foreach (Thread thread in threads) thread.Start();
            foreach (Thread thread in threads) thread.Join();

            Assert.Null(error);
            for (int y = 0; y < src.Height; y++)
                for (int x = 0; x < src.Width; x++)
                    Assert.Equal(one[x, y], many[x, y]);
        }
    }
}
