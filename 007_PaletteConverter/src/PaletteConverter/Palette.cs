using System;
using System.Drawing;
using System.Windows.Forms;

namespace PaletteConverter
{
    /// <summary>
    /// Shows the loaded palette as 10px cells 20px apart, HorizColours to a row, with a 10px margin
    /// before the first cell; it marks the selected cell, and a click on a cell (or the spacing
    /// after it) selects it. The control grows to its rows, so its container scrolls.
    /// </summary>
    public class Palette : Control
    {
        private const int Edge = 10;
        private const int Pitch = 20;
        private const int Cell = 10;
        private int horizColours = 1;

        public Palette()
        {
            this.DoubleBuffered = true;
            GlobalData.LoadedPaletteChange += new EventHandler(GlobalData_Changed);
            GlobalData.SelectedIndexChanged += new EventHandler(GlobalData_Changed);
        }

        public int HorizColours
        {
            get { return horizColours; }
            set
            {
                horizColours = Math.Max(1, value);
                GlobalData_Changed(this, EventArgs.Empty);
            }
        }

        private int Count
        {
            get { return GlobalData.LoadedPalette == null ? 0 : GlobalData.LoadedPalette.Contents.Count; }
        }

        private void GlobalData_Changed(object sender, EventArgs e)
        {
            int rows = (Count + horizColours - 1) / horizColours;
            this.Size = new Size(Edge + horizColours * Pitch, Edge + rows * Pitch);
            this.Invalidate();
        }

        /// <summary>
        /// The index of the colour at a point of the control, or -1 where there is none.
        /// </summary>
        public int IndexAt(Point p)
        {
            if (p.X < Edge || p.Y < Edge) return -1;
            int column = (p.X - Edge) / Pitch;
            int index = (p.Y - Edge) / Pitch * horizColours + column;
            return column < horizColours && index < Count ? index : -1;
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            int index = IndexAt(e.Location);
            if (index != -1)
            {
                GlobalData.SelectedIndex = index;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            for (int i = 0; i < Count; i++)
            {
                Rectangle cell = new Rectangle(Edge + i % horizColours * Pitch, Edge + i / horizColours * Pitch, Cell, Cell);
                using (SolidBrush brush = new SolidBrush(GlobalData.LoadedPalette.Contents[i]))
                    e.Graphics.FillRectangle(brush, cell);
                e.Graphics.DrawRectangle(Pens.Gray, cell);
                if (i == GlobalData.SelectedIndex)
                {
                    cell.Inflate(3, 3);
                    e.Graphics.DrawRectangle(Pens.Black, cell);
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            GlobalData.LoadedPaletteChange -= new EventHandler(GlobalData_Changed);
            GlobalData.SelectedIndexChanged -= new EventHandler(GlobalData_Changed);
            base.Dispose(disposing);
        }
    }
}
