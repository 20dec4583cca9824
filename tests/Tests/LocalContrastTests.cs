/*
 * Tests the LocalContrast effect through its dialog. Controls are set by field name, and the
 * dialog's EffectToken is rendered on a 60 x 60 grey picture with a brighter 20 x 20 patch. Pixels
 * inside the patch (30, 30) and beside it (15, 30) are then compared with their starting values.
 * The review button, the Reset defaults, a partial selection and the ProtectUpDown value are each
 * checked separately.
 */
using System.Drawing;
using System.Windows.Forms;
using LocalContrast;
using PaintDotNet;
using Xunit;

namespace Tests
{
    public class LocalContrastTests
    {
        // A grey patch of 120 on a background of 100.
        static Surface Photo()
        {
            // The patch covers 20 to 39 in both directions; (15, 30) lies 5 pixels outside it,
            // well within the radius of 10 used below.
            return Ui.Picture(60, 60, (x, y) => x >= 20 && x < 40 && y >= 20 && y < 40
                ? Color.FromArgb(120, 120, 120) : Color.FromArgb(100, 100, 100));
        }

        [Fact]
        public void TheDialogsTokenRaisesLocalContrast()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = Ui.OpenDialog(effect);
            Ui.Field<NumericUpDown>(dialog, "AmountUpDown").Value = 80;
            Ui.Field<NumericUpDown>(dialog, "RadiusUpDown").Value = 10;

            Surface src = Photo();
            Surface dst = Ui.Render(effect, dialog.EffectToken, src);
            dialog.Close();

            // Raised local contrast pushes the 120 patch further above its surroundings and the
            // 100 background further below.
            Assert.True(dst[30, 30].R > 120, "the patch gets brighter than " + dst[30, 30].R);
            Assert.True(dst[15, 30].R < 100, "the background beside it gets darker than " + dst[15, 30].R);
            Assert.Equal(255, dst[30, 30].A);
        }

        [Fact]
        public void ReviewShowsTheOriginalAndResetBringsTheDefaultsBack()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = Ui.OpenDialog(effect);
            Ui.Field<NumericUpDown>(dialog, "AmountUpDown").Value = 80;
            Button review = Ui.Field<Button>(dialog, "buttonReview");
            Surface src = Photo();

            // Only the mouse-down is sent and no mouse-up follows, so the button stays held while
            // rendering.
            review.GetType().GetMethod("OnMouseDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                .Invoke(review, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0) });
            // While the button is held, the token renders the source unchanged.
            Surface held = Ui.Render(effect, dialog.EffectToken, src);
            Assert.Equal(src[30, 30], held[30, 30]);
            Assert.Equal(src[15, 30], held[15, 30]);

            Ui.Click(dialog, "Reset");
            EffectPluginConfigToken token = (EffectPluginConfigToken)dialog.EffectToken;
            dialog.Close();
            // Reset gives Amount 20, Radius 60 and Protect 5, undoing the Amount of 80 set above.
            Assert.Equal(new[] { 20, 60, 5 }, new[] { token.Amount, token.Radius, token.Protect });
        }

        [Fact]
        public void EachSelectedPixelStaysInItsColumn()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = Ui.OpenDialog(effect);
            Ui.Field<NumericUpDown>(dialog, "AmountUpDown").Value = 80;
            Ui.Field<NumericUpDown>(dialog, "RadiusUpDown").Value = 10;
            // The selection spans x 10 to 59 at full height, starting in the background left of
            // the patch.
            Ui.AssertSelectedPixelsKeepTheirPlace(effect, dialog.EffectToken, Photo(), new Rectangle(10, 0, 50, 60), 30);
            dialog.Close();
        }

        [Fact]
        public void SmoothingBelowFiveLetsMoreContrastThroughNearWhite()
        {
            EffectPlugin effect = new EffectPlugin();
            var dialog = Ui.OpenDialog(effect);
            Ui.Field<NumericUpDown>(dialog, "AmountUpDown").Value = 80;
            Ui.Field<NumericUpDown>(dialog, "RadiusUpDown").Value = 10;
            // Near white: a 240 patch on 220, where a higher Protect holds contrast back.
            Surface src = Ui.Picture(60, 60, (x, y) => x >= 20 && x < 40 && y >= 20 && y < 40
                ? Color.FromArgb(240, 240, 240) : Color.FromArgb(220, 220, 220));
            Surface five = Ui.Render(effect, dialog.EffectToken, src);
            // Only Protect changes between the two renders, from the dialog's starting 5 down to
            // 2.
            Ui.Field<NumericUpDown>(dialog, "ProtectUpDown").Value = 2;
            Surface two = Ui.Render(effect, dialog.EffectToken, src);
            dialog.Close();
            Assert.True(two[30, 30].R > five[30, 30].R, two[30, 30].R + " against " + five[30, 30].R);
        }
    }
}
