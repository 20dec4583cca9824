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
            return Ui.Picture(40, 20, (x, y) => x < 20 ? Color.FromArgb(30, 40, 35) : Color.FromArgb(230, 225, 220));
        }

        [Fact]
        public void TheDefaultsLiftTheDarkAreaAndTheSwitchOffCopiesTheSource()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = Ui.OpenDialog(effect);
            Surface src = Picture();

            Surface lifted = Ui.Render(effect, dialog.EffectToken, src);
            Assert.True(lifted[5, 10].GetIntensityByte() > src[5, 10].GetIntensityByte() + 5);
            Assert.Equal(src[35, 10], lifted[35, 10]);

            Ui.Field<NumericUpDown>(dialog, "Shadows").Value = 200;
            Surface further = Ui.Render(effect, dialog.EffectToken, src);
            Assert.True(further[5, 10].GetIntensityByte() > lifted[5, 10].GetIntensityByte());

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
    }
}
