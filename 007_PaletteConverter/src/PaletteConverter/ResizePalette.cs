/*
 * A modal dialog built in code that reads one count, 1 to 10000, and hands it back through Size; a
 * caller can set Size, show the form and read Size again after OK.
 */
using System.Drawing;
using System.Windows.Forms;

namespace PaletteConverter
{
    /// <summary>
    /// Asks for the palette's new number of colours, with OK and Cancel. Size is that number.
    /// </summary>
    public class ResizePalette : Form
    {
        private NumericUpDown colours = new NumericUpDown();

        public ResizePalette()
        {
            Label label = new Label();
            label.Text = "Number of colours:";
            label.Location = new Point(12, 15);
            label.AutoSize = true;
            // Set Size only within this range: NumericUpDown throws ArgumentOutOfRangeException
            // for a value outside it, so Size = 0 fails.
            colours.Minimum = 1;
            colours.Maximum = 10000;
            colours.Location = new Point(130, 12);
            colours.Width = 76;
            Button ok = new Button();
            ok.Text = "OK";
            ok.DialogResult = DialogResult.OK;
            ok.Location = new Point(52, 45);
            Button cancel = new Button();
            cancel.Text = "Cancel";
            cancel.DialogResult = DialogResult.Cancel;
            cancel.Location = new Point(133, 45);
            this.Controls.AddRange(new Control[] { label, colours, ok, cancel });
            this.AcceptButton = ok;
            this.CancelButton = cancel;
            this.Text = "Resize Palette";
            this.ClientSize = new Size(220, 80);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.StartPosition = FormStartPosition.CenterParent;
        }

        /// <summary>
        /// The new modifier hides Form.Size only through a ResizePalette reference; through a Form
        /// or Control reference, Size is still the window size.
        /// </summary>
        public new int Size
        {
            get { return (int)colours.Value; }
            set { colours.Value = value; }
        }
    }
}
