/*
 * A Help-menu command that shows the about box modally and disposes of it once it closes. It has
 * no icon or shortcut, and it sets SucceedsSeperator.
 */
using PaletteConverter.Properties;
using System.Windows.Forms;
using System.Drawing;

namespace PaletteConverter
{
    public class About : PCommand
    {
        #region required functions
        public string Name { get { return "&About.."; } }
        public string Menu { get { return "&Help"; } }
        public bool SucceedsSeperator { get { return true; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.None; } }
        #endregion

        public void Run()
        {
            AboutBox AB = new AboutBox();
            // ShowDialog blocks until the box closes, so Dispose runs only afterward.
            AB.ShowDialog();
            AB.Dispose();
        }
    }
}
