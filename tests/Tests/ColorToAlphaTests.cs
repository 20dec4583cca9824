using System.Drawing;
using System.Windows.Forms;
using ColorToAlpha;
using PaintDotNet;
using Xunit;

namespace Tests
{
    public class ColorToAlphaTests
    {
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

            Assert.Equal(new byte[] { 0, 255, 255 }, Alphas(effect, dialog));

            Set(dialog, "huefrom", 200);
            Set(dialog, "hueto", 250);
            Assert.Equal(new byte[] { 255, 0, 255 }, Alphas(effect, dialog));

            Ui.Field<CheckBox>(dialog, "Invert").Checked = true;
            Assert.Equal(new byte[] { 0, 255, 0 }, Alphas(effect, dialog));

            Ui.Field<CheckBox>(dialog, "Invert").Checked = false;
            Set(dialog, "Feather", 3);
            Surface dst = Ui.Render(effect, dialog.EffectToken, Picture());
            Assert.True(dst[2, 5].A > 250 && dst[30, 5].A < 5, "away from the edge the mask holds");
            Assert.InRange(dst[19, 5].A, 20, 235);
            Assert.Equal(Orange.R, dst[19, 5].R);
            dialog.Close();
        }

        [Fact]
        public void AHueRangeFromAboveToWrapsPastZero()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = (ColorToAlpha.ColorToAlpha)Ui.OpenDialog(effect);
            Set(dialog, "huefrom", 300);
            Set(dialog, "hueto", 60);
            Assert.Equal(new byte[] { 0, 255, 0 }, Alphas(effect, dialog));
            dialog.Close();
        }
    }
}
