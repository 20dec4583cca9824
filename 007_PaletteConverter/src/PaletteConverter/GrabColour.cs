/*
 * Lets the user pick a colour from the screen into the loaded palette. Run captures the primary
 * screen to a bitmap and shows it in a borderless, full-screen modal form. Moving the mouse fills
 * a 100-pixel preview panel in the lower right corner with the pixel under the pointer. A click
 * writes that pixel into the palette slot at the selected index, marks the palette unsaved, logs
 * the pick and closes the form. Run then disposes of the form and the bitmap.
 */
using System.Linq;
using PaletteConverter.Properties;
using System.Windows.Forms;
using System.Drawing;

namespace PaletteConverter
{
    public class GrabColour : PCommand
    {
        private Form grabColourForm;
        private Graphics screenGrabG;
        private Bitmap screenGrab;
        private Panel colourPreviewPanel;

        #region required functions
        public string Name { get { return "&Grab Colour"; } }
        public string Menu { get { return "&Tools"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.None; } }
        #endregion

        public void Run()
        {
            // The capture and the form share the primary screen's bounds, so mouse coordinates map
            // one-to-one onto bitmap pixels.
            screenGrab = new Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height);
            screenGrabG = Graphics.FromImage(screenGrab);
            screenGrabG.CopyFromScreen(Point.Empty, Point.Empty, screenGrab.Size);
            screenGrabG.Dispose();

            grabColourForm = new Form();
            grabColourForm.StartPosition = FormStartPosition.Manual;
            grabColourForm.Bounds = Screen.PrimaryScreen.Bounds;
            grabColourForm.FormBorderStyle = FormBorderStyle.None;
            grabColourForm.BackgroundImage = screenGrab;

            colourPreviewPanel = new Panel();
            colourPreviewPanel.Location = new Point(grabColourForm.Width - 100, grabColourForm.Height - 100);
            colourPreviewPanel.Size = new Size(100, 100);

            grabColourForm.Controls.Add(colourPreviewPanel);

            grabColourForm.MouseClick += new MouseEventHandler(grabColourForm_MouseClick);
            grabColourForm.MouseMove += new MouseEventHandler(grabColourForm_MouseMove);

            grabColourForm.ShowDialog();
            // ShowDialog returns only after the click handler closes the form, so disposal happens
            // after the pick.
            grabColourForm.Dispose();
            screenGrab.Dispose();
        }

        private Color RolloverColour(MouseEventArgs e)
        {
            return screenGrab.GetPixel(e.X, e.Y);
        }

        private void grabColourForm_MouseMove(object sender, MouseEventArgs e)
        {
            colourPreviewPanel.BackColor = RolloverColour(e);
        }

        private void grabColourForm_MouseClick(object sender, MouseEventArgs e)
        {
            StoredPalette tempSP = GlobalData.LoadedPalette;
            // The palette is edited in place and then assigned back, and SelectedIndex is assigned
            // to itself, so that both setters run.
            tempSP.Contents[GlobalData.SelectedIndex] = RolloverColour(e);
            GlobalData.LoadedPalette = tempSP;
            GlobalData.SelectedIndex = GlobalData.SelectedIndex;
            grabColourForm.Close();
            GlobalData.UnSaved = true;

            GlobalData.LogAction("Grabbed colour from screen: " + tempSP.Contents[GlobalData.SelectedIndex].ToString() + 
                ". Desktop size: " + Screen.PrimaryScreen.Bounds.ToString() + ". Position: " + e.Location.ToString() + ".");            
        }
    }
}
