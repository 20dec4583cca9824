/*
 * Draws a hue and saturation field, a value slider and a swatch inside fixed rectangles. State is
 * cursorPos (hue across, saturation down) and value (0..100). A mouse press decides which area is
 * being dragged. Later moves with the left button held keep picking there. Each pick rebuilds the
 * colour from the cursor and value and keeps the old alpha. Setting SelectedColour converts the
 * colour to HSV and moves the cursor to match.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using PaintDotNet;
using PaletteConverter.Properties;

namespace PaletteConverter.Controls
{
    /// <summary>
    /// A colour picker: a hue (across) and saturation (down) field with a place cursor, a value
    /// slider beside it, and the selected colour below over a checkerboard. Setting SelectedColour
    /// moves the cursor and raises nothing; a pick by the user raises SelectedColourChanged.
    /// </summary>
    public class ColourPicker : Control
    {
        private static readonly Rectangle Field = new Rectangle(0, 0, 180, 180);
        private static readonly Rectangle Slider = new Rectangle(190, 0, 24, 180);
        private static readonly Rectangle Swatch = new Rectangle(0, 190, 214, 82);
        private Color selectedColour = Color.Black;
        private Point cursorPos;
        private int value;
        private bool dragField;
        private bool dragSlider;

        public event EventHandler SelectedColourChanged;

        public ColourPicker()
        {
            this.DoubleBuffered = true;
        }

        /// <summary>
        /// The place cursor in the field: x is the hue, y the saturation from full at the top.
        /// </summary>
        public Point CursorPos
        {
            get { return cursorPos; }
            set
            {
                // Clamps both axes to 0..179, so a drag past the edge stops at the border.
                cursorPos = new Point(Math.Max(0, Math.Min(Field.Width - 1, value.X)), Math.Max(0, Math.Min(Field.Height - 1, value.Y)));
                Invalidate();
            }
        }

        public Color SelectedColour
        {
            get { return selectedColour; }
            set
            {
                selectedColour = value;
                HsvColor hsv = new RgbColor(value.R, value.G, value.B).ToHsv();
                this.value = hsv.Value;
                // Hue 180 and saturation 50 give x = 180 * 180 / 360 = 90 and y = 50 * 179 / 100 =
                // 89 under integer division.
                CursorPos = new Point(hsv.Hue * Field.Width / 360, (100 - hsv.Saturation) * (Field.Height - 1) / 100);
            }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            // Both tests are made at the press. A press outside both areas makes Pick return
            // early, and later moves do nothing until the next press.
            dragField = Field.Contains(e.Location);
            dragSlider = Slider.Contains(e.Location);
            Pick(e.Location);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (e.Button == MouseButtons.Left) Pick(e.Location);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            dragField = dragSlider = false;
        }

        private void Pick(Point p)
        {
            if (dragField)
            {
                CursorPos = p;
            }
            else if (dragSlider)
            {
                // The y offset is clamped to 0..179 and mapped upside down: the top row gives 100,
                // the bottom 0, and offset 90 gives 100 - 9000 / 179 = 100 - 50 = 50.
                value = 100 - Math.Max(0, Math.Min(Slider.Height - 1, p.Y - Slider.Top)) * 100 / (Slider.Height - 1);
            }
            else
            {
                return;
            }
            // Reverses the cursor mapping with integer division, so a round trip can drift: y 89
            // gives 100 - 8900 / 179 = 51, not the 50 it came from.
            HsvColor hsv = new HsvColor(cursorPos.X * 360 / Field.Width, 100 - cursorPos.Y * 100 / (Field.Height - 1), value);
            // Only RGB comes from the HSV colour; the alpha of the previous colour is kept.
            selectedColour = Color.FromArgb(selectedColour.A, RgbColor.FromHsv(hsv).ToColor());
            Invalidate();
            // Raised only from picks, so setting SelectedColour in code raises nothing.
            if (SelectedColourChanged != null) SelectedColourChanged(this, EventArgs.Empty);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            g.DrawImage(Resources.huefade, Field);
            g.DrawRectangle(Pens.Gray, Field);
            Bitmap cursor = Resources._2dplacecursor;
            // Offsets by half the bitmap so the cursor image is centred on the position.
            g.DrawImage(cursor, cursorPos.X - cursor.Width / 2, cursorPos.Y - cursor.Height / 2);
            g.DrawRectangle(Pens.Black, cursorPos.X - 3, cursorPos.Y - 3, 6, 6);
            g.DrawImage(Resources.valueslider, Slider);
            g.DrawRectangle(Pens.Gray, Slider);
            // Inverse of the slider mapping in Pick: value 50 draws the marker at 0 + 50 * 179 /
            // 100 = 89.
            int y = Slider.Top + (100 - value) * (Slider.Height - 1) / 100;
            g.DrawLine(Pens.Black, Slider.Left - 3, y, Slider.Right + 3, y);
            // The checkerboard goes under the swatch so a colour with partial alpha shows through.
            using (TextureBrush board = new TextureBrush(Resources.cboard))
                g.FillRectangle(board, Swatch);
            using (SolidBrush brush = new SolidBrush(selectedColour))
                g.FillRectangle(brush, Swatch);
        }
    }
}
