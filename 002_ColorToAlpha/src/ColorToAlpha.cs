/*
 * Builds the settings dialog for Color to Alpha and keeps its controls and the effect token in
 * step. The constructor calls AddValue nine times and then AddCheck five times; each call places
 * its controls from the running rows and checks counters, so the call order fixes the layout, and
 * the buttons and client size can only be placed once all rows exist. InitialInitToken supplies a
 * fresh token, InitDialogFromToken copies a token into the controls, and InitTokenFromDialog
 * copies the controls back. Any edit by the user reaches the token through FinishTokenUpdate.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using PaintDotNet.Effects;

namespace ColorToAlpha
{
    /// <summary>
    /// Settings for Color to Alpha: a slider and a number box for each range end and value of the
    /// token, its check boxes, OK and Cancel. Every change goes to the token through
    /// FinishTokenUpdate; a token from the dialog is marked Loaded.
    /// </summary>
    public class ColorToAlpha : EffectConfigDialog
    {
        /// <summary>
        /// Only the number boxes are kept as fields; each one's slider is reachable only through
        /// the handlers AddValue attaches to it.
        /// </summary>
        private NumericUpDown huefrom, hueto, satfrom, satto, bnessfrom, bnessto, Tolerance, Feather, BaseAlpha;
        private CheckBox Huebox, Satbox, Bnessbox, Invert, Ovrride;
        private Button buttonOK;
        private Button buttonCancel;
        /// <summary>
        /// Counts the slider rows placed so far; each row is 44 pixels tall and every later control
        /// is positioned from it.
        /// </summary>
        private int rows;
        /// <summary>
        /// Counts the check boxes placed so far; each takes 22 pixels below the last slider row.
        /// </summary>
        private int checks;

        public ColorToAlpha()
        {
            this.Text = "Color to Alpha";
            this.huefrom = AddValue("Hue from", 0, 359);
            this.hueto = AddValue("Hue to", 0, 359);
            this.satfrom = AddValue("Saturation from", 0, 100);
            this.satto = AddValue("Saturation to", 0, 100);
            this.bnessfrom = AddValue("Brightness from", 0, 255);
            this.bnessto = AddValue("Brightness to", 0, 255);
            this.Tolerance = AddValue("Tolerance", 0, 255);
            this.Feather = AddValue("Feather", 0, 50);
            this.BaseAlpha = AddValue("Base alpha", 0, 255);
            this.Huebox = AddCheck("Match hue");
            this.Satbox = AddCheck("Match saturation");
            this.Bnessbox = AddCheck("Match brightness");
            this.Invert = AddCheck("Invert");
            this.Ovrride = AddCheck("Override source alpha");

            this.buttonOK = new Button();
            this.buttonOK.Text = "OK";
            this.buttonOK.DialogResult = DialogResult.OK;
            // The buttons sit below every row and check box: with 9 rows and 5 checks, y = 40 + 9
            // * 44 + 5 * 22 = 546.
            this.buttonOK.Location = new Point(176, 40 + rows * 44 + checks * 22);
            this.buttonCancel = new Button();
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.DialogResult = DialogResult.Cancel;
            this.buttonCancel.Location = new Point(257, 40 + rows * 44 + checks * 22);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.buttonCancel);
            this.AcceptButton = this.buttonOK;
            this.CancelButton = this.buttonCancel;
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            // Height follows the same counters as the buttons: 72 + 396 + 110 = 578, which leaves
            // 32 pixels under the buttons at y 546.
            this.ClientSize = new Size(344, 72 + rows * 44 + checks * 22);
        }

        /// <summary>
        /// A caption, a slider and a number box kept equal; a change of either goes to the token.
        /// </summary>
        private NumericUpDown AddValue(string text, int minimum, int maximum)
        {
            Label label = new Label();
            label.Text = text;
            label.AutoSize = true;
            // The caption sits at 6 + rows * 44 and the slider and box 16 pixels lower; the third
            // call (rows = 2) puts them at y 94 and 110.
            label.Location = new Point(12, 6 + rows * 44);
            TrackBar bar = new TrackBar();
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
            // Scroll is raised only by the user moving the slider, so setting the box here cannot
            // loop back. The box's ValueChanged then sends the change to the token once.
            bar.Scroll += delegate { box.Value = bar.Value; };
            box.ValueChanged += delegate
            {
                // Setting the slider's Value from code raises no Scroll, so a typed number moves
                // the slider without coming back to the box.
                bar.Value = (int)box.Value;
                this.FinishTokenUpdate();
            };
            this.Controls.Add(label);
            this.Controls.Add(bar);
            this.Controls.Add(box);
            // Incremented after placing, so the next AddValue or AddCheck lands one row lower.
            rows++;
            return box;
        }

        private CheckBox AddCheck(string text)
        {
            CheckBox check = new CheckBox();
            check.Text = text;
            check.AutoSize = true;
            // Check boxes stack under all slider rows. With 9 rows the first is at y 408 and the
            // next at 430, so every AddValue call must come before any AddCheck call.
            check.Location = new Point(12, 12 + rows * 44 + checks * 22);
            check.CheckedChanged += delegate { this.FinishTokenUpdate(); };
            this.Controls.Add(check);
            checks++;
            return check;
        }

        protected override void InitialInitToken()
        {
            // Gives a default token when there is no earlier one to load.
            this.theEffectToken = new EffectPluginConfigToken();
        }

        protected override void InitDialogFromToken(EffectConfigToken effectToken)
        {
            // The cast throws InvalidCastException for any other token type.
            EffectPluginConfigToken token = (EffectPluginConfigToken)effectToken;
            // Each assignment that changes a control raises its ValueChanged or CheckedChanged
            // handler, and with it FinishTokenUpdate. A token value outside a box's
            // Minimum..Maximum makes NumericUpDown throw ArgumentOutOfRangeException.
            this.huefrom.Value = token.huefrom;
            this.hueto.Value = token.hueto;
            this.satfrom.Value = token.satfrom;
            this.satto.Value = token.satto;
            this.bnessfrom.Value = token.bnessfrom;
            this.bnessto.Value = token.bnessto;
            this.Tolerance.Value = token.Tolerance;
            this.Feather.Value = token.Feather;
            this.BaseAlpha.Value = token.BaseAlpha;
            this.Huebox.Checked = token.Huebox;
            this.Satbox.Checked = token.Satbox;
            this.Bnessbox.Checked = token.Bnessbox;
            this.Invert.Checked = token.Invert;
            this.Ovrride.Checked = token.Ovrride;
        }

        protected override void InitTokenFromDialog()
        {
            EffectPluginConfigToken token = (EffectPluginConfigToken)this.EffectToken;
            // The boxes keep whole numbers, so the cast from decimal loses nothing.
            token.huefrom = (int)this.huefrom.Value;
            token.hueto = (int)this.hueto.Value;
            token.satfrom = (int)this.satfrom.Value;
            token.satto = (int)this.satto.Value;
            token.bnessfrom = (int)this.bnessfrom.Value;
            token.bnessto = (int)this.bnessto.Value;
            token.Tolerance = (int)this.Tolerance.Value;
            token.Feather = (int)this.Feather.Value;
            token.BaseAlpha = (int)this.BaseAlpha.Value;
            token.Huebox = this.Huebox.Checked;
            token.Satbox = this.Satbox.Checked;
            token.Bnessbox = this.Bnessbox.Checked;
            token.Invert = this.Invert.Checked;
            token.Ovrride = this.Ovrride.Checked;
            token.Loaded = true;
        }
    }
}
