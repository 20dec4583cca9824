/*
 * Builds the Sharpen+ settings dialog in code and keeps it in step with the effect's token. Twelve
 * AddValue calls stack rows of caption, slider and number box, top to bottom in call order, which
 * differs from the field order. The rows count then places the check box, the buttons and the
 * window height. InitDialogFromToken and InitTokenFromDialog copy every value between the token
 * and the controls by matching names.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using PaintDotNet.Effects;

namespace Sharpen_
{
    /// <summary>
    /// Settings for Sharpen+: a slider and a number box for each value of the token, the switch,
    /// OK and Cancel. Every change goes to the token through FinishTokenUpdate.
    /// </summary>
    public class EffectPluginConfigDialog : EffectConfigDialog
    {
        private NumericUpDown Radius, Redvalue, Greenvalue, Bluevalue, Amount, Threshold,
            Dark, Bright, Highlights, High_T, Shadows, Shadows_T;
        private CheckBox checkBox1;
        private Button buttonOK;
        private Button buttonCancel;
        /// <summary>
        /// Rows added so far; 12 once the constructor's AddValue calls are done.
        /// </summary>
        private int rows;

        public EffectPluginConfigDialog()
        {
            this.Text = "Sharpen+";
            this.Amount = AddValue("Amount (%)", 0, 500);
            this.Radius = AddValue("Radius", 1, 100);
            // The maximum of 2550 is 255 * 10, so the full range is 255 levels in steps of a
            // tenth.
            this.Threshold = AddValue("Threshold (tenths of a level)", 0, 2550);
            this.Dark = AddValue("Dark (%)", 0, 200);
            this.Bright = AddValue("Bright (%)", 0, 200);
            this.Highlights = AddValue("Highlights (%)", 0, 200);
            this.High_T = AddValue("Highlights range (levels from white)", 0, 255);
            this.Shadows = AddValue("Shadows (%)", 0, 200);
            this.Shadows_T = AddValue("Shadows range (levels)", 0, 255);
            this.Redvalue = AddValue("Red (%)", 0, 200);
            this.Greenvalue = AddValue("Green (%)", 0, 200);
            this.Bluevalue = AddValue("Blue (%)", 0, 200);

            this.checkBox1 = new CheckBox();
            this.checkBox1.Text = "Sharpen";
            this.checkBox1.AutoSize = true;
            // At y = 12 + 12 * 44 = 540, just under the last row.
            this.checkBox1.Location = new Point(12, 12 + rows * 44);
            this.checkBox1.CheckedChanged += delegate { this.FinishTokenUpdate(); };
            this.Controls.Add(this.checkBox1);

            this.buttonOK = new Button();
            this.buttonOK.Text = "OK";
            this.buttonOK.DialogResult = DialogResult.OK;
            // The buttons sit at y = 40 + 528 = 568, and the client area set below is 72 + 528 =
            // 600 tall.
            this.buttonOK.Location = new Point(176, 40 + rows * 44);
            this.buttonCancel = new Button();
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.DialogResult = DialogResult.Cancel;
            this.buttonCancel.Location = new Point(257, 40 + rows * 44);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.buttonCancel);
            this.AcceptButton = this.buttonOK;
            this.CancelButton = this.buttonCancel;
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.ClientSize = new Size(344, 72 + rows * 44);
        }

        /// <summary>
        /// A caption, a slider and a number box kept equal; a change of either goes to the token.
        /// </summary>
        private NumericUpDown AddValue(string text, int minimum, int maximum)
        {
            Label label = new Label();
            label.Text = text;
            label.AutoSize = true;
            // Row layout: the caption at rows * 44 + 6 and the slider and box at + 22, so rows
            // never overlap.
            label.Location = new Point(12, 6 + rows * 44);
            TrackBar bar = new TrackBar();
            bar.Minimum = minimum;
            bar.Maximum = maximum;
            bar.TickStyle = TickStyle.None;
            bar.AutoSize = false;
            bar.Location = new Point(8, 22 + rows * 44);
            bar.Size = new Size(247, 24);
            NumericUpDown box = new NumericUpDown();
            // Same range as the slider, so a value copied either way stays in range.
            box.Minimum = minimum;
            box.Maximum = maximum;
            box.Location = new Point(261, 22 + rows * 44);
            box.Size = new Size(71, 20);
            // Scroll fires only on user moves. It sets the box, whose ValueChanged writes the
            // slider back and reports the change once. Setting bar.Value in code raises no Scroll,
            // so the two handlers do not loop.
            bar.Scroll += delegate { box.Value = bar.Value; };
            box.ValueChanged += delegate
            {
                bar.Value = (int)box.Value;
                this.FinishTokenUpdate();
            };
            this.Controls.Add(label);
            this.Controls.Add(bar);
            this.Controls.Add(box);
            // Counted after placing, so the next row goes 44px lower.
            rows++;
            return box;
        }

        protected override void InitialInitToken()
        {
            // A fresh token of the type the casts below expect.
            this.theEffectToken = new EffectPluginConfigToken();
        }

        protected override void InitDialogFromToken(EffectConfigToken effectToken)
        {
            // InvalidCastException for any other token type.
            EffectPluginConfigToken token = (EffectPluginConfigToken)effectToken;
            // Token values outside a box's range throw ArgumentOutOfRangeException (Radius 0,
            // Threshold 2551). Each value that differs from the box fires ValueChanged and reports
            // a change.
            this.Radius.Value = token.Radius;
            this.Redvalue.Value = token.Redvalue;
            this.Greenvalue.Value = token.Greenvalue;
            this.Bluevalue.Value = token.Bluevalue;
            this.Amount.Value = token.Amount;
            this.Threshold.Value = token.Threshold;
            this.Dark.Value = token.Dark;
            this.Bright.Value = token.Bright;
            this.Highlights.Value = token.Highlights;
            this.High_T.Value = token.High_T;
            this.Shadows.Value = token.Shadows;
            this.Shadows_T.Value = token.Shadows_T;
            this.checkBox1.Checked = token.checkBox1;
        }

        protected override void InitTokenFromDialog()
        {
            EffectPluginConfigToken token = (EffectPluginConfigToken)this.EffectToken;
            // The reverse of InitDialogFromToken: all twelve boxes and the check box go back into
            // the token.
            token.Radius = (int)this.Radius.Value;
            token.Redvalue = (int)this.Redvalue.Value;
            token.Greenvalue = (int)this.Greenvalue.Value;
            token.Bluevalue = (int)this.Bluevalue.Value;
            token.Amount = (int)this.Amount.Value;
            token.Threshold = (int)this.Threshold.Value;
            token.Dark = (int)this.Dark.Value;
            token.Bright = (int)this.Bright.Value;
            token.Highlights = (int)this.Highlights.Value;
            token.High_T = (int)this.High_T.Value;
            token.Shadows = (int)this.Shadows.Value;
            token.Shadows_T = (int)this.Shadows_T.Value;
            token.checkBox1 = this.checkBox1.Checked;
        }
    }
}
