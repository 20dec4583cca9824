/*
 * These tests render the shadow and highlight effect with the settings of its dialog, which each
 * test opens and closes, and compare chosen output pixels with the source or with other renders.
 */
using System.Drawing;
using System.Windows.Forms;
using PaintDotNet;
using ShadowHighlight;
using Xunit;

namespace Tests
{
    public class ShadowHighlightTests
    {
        // A dark left half and a bright right half.
        static Surface Picture()
        {
            // Columns 0 to 19 are dark and 20 to 39 are bright; the pixels (5, 10) and (35, 10)
            // used below sit well inside each half.
            return Ui.Picture(40, 20, (x, y) => x < 20 ? Color.FromArgb(30, 40, 35) : Color.FromArgb(230, 225, 220));
        }

        [Fact]
        public void TheDefaultsLiftTheDarkAreaAndTheSwitchOffCopiesTheSource()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = Ui.OpenDialog(effect);
            Surface src = Picture();

            Surface lifted = Ui.Render(effect, dialog.EffectToken, src);
            // With the defaults a dark pixel must gain more than 5 in intensity while a bright one
            // stays exactly as it was.
            Assert.True(lifted[5, 10].GetIntensityByte() > src[5, 10].GetIntensityByte() + 5);
            Assert.Equal(src[35, 10], lifted[35, 10]);

            Ui.Field<NumericUpDown>(dialog, "Shadows").Value = 200;
            Surface further = Ui.Render(effect, dialog.EffectToken, src);
            Assert.True(further[5, 10].GetIntensityByte() > lifted[5, 10].GetIntensityByte());

            // Unchecking checkBox2 must leave both halves equal to the source.
            Ui.Field<CheckBox>(dialog, "checkBox2").Checked = false;
            Surface off = Ui.Render(effect, dialog.EffectToken, src);
            dialog.Close();
            Assert.Equal(src[5, 10], off[5, 10]);
            Assert.Equal(src[35, 10], off[35, 10]);
        }

        [Fact]
        public void HighlightsAboveZeroDarkenABrightArea()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = Ui.OpenDialog(effect);
            Ui.Field<NumericUpDown>(dialog, "Highlights").Value = 100;
            Surface src = Picture();
            Surface dst = Ui.Render(effect, dialog.EffectToken, src);
            dialog.Close();
            Assert.True(dst[35, 10].GetIntensityByte() < src[35, 10].GetIntensityByte());
        }

        [Fact]
        public void EachSelectedPixelStaysInItsColumn()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = Ui.OpenDialog(effect);
            // Columns 10 to 39 are selected, crossing the edge between dark and bright at column
            // 20, and row 10 is compared.
            Ui.AssertSelectedPixelsKeepTheirPlace(effect, dialog.EffectToken, Picture(), new Rectangle(10, 0, 30, 20), 10);
            dialog.Close();
        }

        [Fact]
        public void AZeroChannelOrABlackBackgroundIsLiftedLikeItsNeighbours()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = Ui.OpenDialog(effect);
            // Ssaturation is set to 0 so the lifted green and blue channels can be compared
            // between a pure red and a nearly pure one.
            Ui.Field<NumericUpDown>(dialog, "Ssaturation").Value = 0;
            Surface pure = Ui.Render(effect, dialog.EffectToken, Ui.Picture(20, 20, (x, y) => Color.FromArgb(80, 0, 0)));
            Surface near = Ui.Render(effect, dialog.EffectToken, Ui.Picture(20, 20, (x, y) => Color.FromArgb(80, 1, 1)));
            // Lifting (80, 0, 0) may give a green at most 5 below that of lifting (80, 1, 1), and
            // its green and blue must match.
            Assert.InRange(pure[10, 10].G, near[10, 10].G - 5, near[10, 10].G);
            Assert.Equal(pure[10, 10].G, pure[10, 10].B);

            // A faint speck on black: its blurred surroundings are black.
            Surface speck = Ui.Render(effect, dialog.EffectToken, Ui.Picture(40, 40, (x, y) => x == 20 && y == 20 ? Color.FromArgb(2, 2, 2) : Color.Black));
            dialog.Close();
            Assert.True(speck[20, 20].R >= 2, "the speck keeps or gains its light, not " + speck[20, 20].R);
            // Pixel (5, 5) lies 15 pixels from the speck in both directions and must stay black.
            Assert.Equal(0, speck[5, 5].R);
        }
    }
}
