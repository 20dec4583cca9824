/*
 * Builds the settings dialog for a Paint.NET effect entirely in code and keeps it in step with the
 * effect's token. Each AddValue call stacks one row of caption, slider and number box 44px below
 * the last and counts it in rows. The check boxes, the buttons and the window height are placed
 * from that count, so they must be laid out after every AddValue call. InitDialogFromToken copies
 * the token into the controls and InitTokenFromDialog copies them back, with field names matching
 * token members one for one.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using PaintDotNet.Effects;

namespace ShadowHighlight
{
    /// <summary>
    /// Settings for Shadow / Highlight Recovery: a slider and a number box for each value of the
    /// token, its two check boxes (checkBox2 switches the effect on), OK and Cancel. Every change
    /// goes to the token through FinishTokenUpdate.
    /// </summary>
    public class EffectPluginConfigDialog : EffectConfigDialog
    {
        private NumericUpDown Shadows, Shadows_T, Deepshadow, Slevels, Ssaturation, Highlights, High_T, Hsaturation, Radius, Redvalue, Greenvalue, Bluevalue, Bshadows, Bhighlights, Bsmoothing;
        private CheckBox checkBox1, checkBox2;
        private Button buttonOK;
        private Button buttonCancel;
        /// <summary>
        /// Number of AddValue rows so far; it is the vertical slot of the next row and ends at 15.
        /// </summary>
        private int rows;

        public EffectPluginConfigDialog()
        {
            this.Text = "Shadow / Highlight Recovery";
            this.Shadows = AddValue("Shadows (%)", 0, 200);
            this.Shadows_T = AddValue("Shadows tonal width", 0, 100);
            this.Deepshadow = AddValue("Deep shadows", 0, 100);
            this.Slevels = AddValue("Shadow levels (%)", 0, 100);
            this.Ssaturation = AddValue("Shadow saturation (%)", 0, 100);
            this.Highlights = AddValue("Highlights (%)", 0, 100);
            this.High_T = AddValue("Highlights tonal width", 0, 100);
            this.Hsaturation = AddValue("Highlight saturation (%)", 0, 100);
            this.Radius = AddValue("Radius", 1, 100);
            this.Redvalue = AddValue("Red (%)", 0, 200);
            this.Greenvalue = AddValue("Green (%)", 0, 200);
            this.Bluevalue = AddValue("Blue (%)", 0, 200);
            this.Bshadows = AddValue("Black shadows (%)", 0, 200);
            this.Bhighlights = AddValue("Black highlights (%)", 0, 200);
            this.Bsmoothing = AddValue("Black smoothing (%)", 0, 100);

            this.checkBox2 = new CheckBox();
            this.checkBox2.Text = "Recover shadows and highlights";
            this.checkBox2.AutoSize = true;
            // With 15 rows this is y = 12 + 15 * 44 = 672, just under the last row; checkBox1 sits
            // 22px lower, at 694.
            this.checkBox2.Location = new Point(12, 12 + rows * 44);
            this.checkBox2.CheckedChanged += delegate { this.FinishTokenUpdate(); };
            this.Controls.Add(this.checkBox2);

            this.checkBox1 = new CheckBox();
            this.checkBox1.Text = "checkBox1";
            this.checkBox1.AutoSize = true;
            this.checkBox1.Location = new Point(12, 12 + rows * 44 + 22);
            this.checkBox1.CheckedChanged += delegate { this.FinishTokenUpdate(); };
            this.Controls.Add(this.checkBox1);

            this.buttonOK = new Button();
            this.buttonOK.Text = "OK";
            this.buttonOK.DialogResult = DialogResult.OK;
            // The buttons sit at y = 62 + 660 = 722, and the client area set below is 94 + 660 =
            // 754 tall.
            this.buttonOK.Location = new Point(176, 62 + rows * 44);
            this.buttonCancel = new Button();
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.DialogResult = DialogResult.Cancel;
            this.buttonCancel.Location = new Point(257, 62 + rows * 44);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.buttonCancel);
            this.AcceptButton = this.buttonOK;
            this.CancelButton = this.buttonCancel;
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.ClientSize = new Size(344, 94 + rows * 44);
        }

        /// <summary>
        /// A caption, a slider and a number box kept equal; a change of either goes to the token.
        /// </summary>
        private NumericUpDown AddValue(string text, int minimum, int maximum)
        {
            Label label = new Label();
            label.Text = text;
            label.AutoSize = true;
            // Each row takes 44px: the caption at +6 and the slider and box at +22, counted from
            // rows * 44.
            label.Location = new Point(12, 6 + rows * 44);
            TrackBar bar = new TrackBar();
            // The slider and the box get the same range, so copying a value from one to the other
            // never falls outside the range.
            bar.Minimum = minimum;
            bar.Maximum = maximum;
            bar.TickStyle = TickStyle.None;
            bar.AutoSize = false;
            bar.Location = new Point(8, 22 + rows * 44);
            bar.Size = new Size(247, 24);
            NumericUpDown box = new NumericUpDown();
            box.Minimum = minimum;
            box.Maximum = maximum;
            box.Location = new Point(261, 22 + rows * 44);
            box.Size = new Size(71, 20);
            // A drag sets the box, and the box's ValueChanged then writes the same value back to
            // the slider and reports the change, so each change is reported once, whichever
            // control moved. Setting TrackBar.Value in code raises no Scroll, so the two handlers
            // do not loop.
            bar.Scroll += delegate { box.Value = bar.Value; };
            box.ValueChanged += delegate
            {
                bar.Value = (int)box.Value;
                this.FinishTokenUpdate();
            };
            this.Controls.Add(label);
            this.Controls.Add(bar);
            this.Controls.Add(box);
            // Incremented after placing, so the next call lands one row lower.
            rows++;
            return box;
        }

        protected override void InitialInitToken()
        {
            // Gives the base class a fresh token of this effect's own type, the type the casts
            // below expect.
            this.theEffectToken = new EffectPluginConfigToken();
        }

        protected override void InitDialogFromToken(EffectConfigToken effectToken)
        {
            // A token of any other type throws InvalidCastException here.
            EffectPluginConfigToken token = (EffectPluginConfigToken)effectToken;
            // A NumericUpDown throws ArgumentOutOfRangeException for a value outside its range, so
            // a token value beyond AddValue's limits (Radius 0, Shadows 201) fails here. A value
            // that differs from the box also raises ValueChanged and so reports a change.
            this.Shadows.Value = token.Shadows;
            this.Shadows_T.Value = token.Shadows_T;
            this.Deepshadow.Value = token.Deepshadow;
            this.Slevels.Value = token.Slevels;
            this.Ssaturation.Value = token.Ssaturation;
            this.Highlights.Value = token.Highlights;
            this.High_T.Value = token.High_T;
            this.Hsaturation.Value = token.Hsaturation;
            this.Radius.Value = token.Radius;
            this.Redvalue.Value = token.Redvalue;
            this.Greenvalue.Value = token.Greenvalue;
            this.Bluevalue.Value = token.Bluevalue;
            this.Bshadows.Value = token.Bshadows;
            this.Bhighlights.Value = token.Bhighlights;
            this.Bsmoothing.Value = token.Bsmoothing;
            this.checkBox1.Checked = token.checkBox1;
            this.checkBox2.Checked = token.checkBox2;
        }

        protected override void InitTokenFromDialog()
        {
            EffectPluginConfigToken token = (EffectPluginConfigToken)this.EffectToken;
            token.Shadows = (int)this.Shadows.Value;
            token.Shadows_T = (int)this.Shadows_T.Value;
            token.Deepshadow = (int)this.Deepshadow.Value;
            token.Slevels = (int)this.Slevels.Value;
            token.Ssaturation = (int)this.Ssaturation.Value;
            token.Highlights = (int)this.Highlights.Value;
            token.High_T = (int)this.High_T.Value;
            token.Hsaturation = (int)this.Hsaturation.Value;
            token.Radius = (int)this.Radius.Value;
            token.Redvalue = (int)this.Redvalue.Value;
            token.Greenvalue = (int)this.Greenvalue.Value;
            token.Bluevalue = (int)this.Bluevalue.Value;
            token.Bshadows = (int)this.Bshadows.Value;
            token.Bhighlights = (int)this.Bhighlights.Value;
            token.Bsmoothing = (int)this.Bsmoothing.Value;
            token.checkBox1 = this.checkBox1.Checked;
            token.checkBox2 = this.checkBox2.Checked;
        }
    }
}
