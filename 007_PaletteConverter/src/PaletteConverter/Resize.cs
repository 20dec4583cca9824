/*
 * A Tools-menu command that asks for a new colour count and rebuilds the palette to that length.
 * Existing colours keep their positions, those past the new end are dropped, and any new slots are
 * filled with white. The result is then recorded in the undo history.
 */
using System;
using System.Linq;
using PaletteConverter.Properties;
using System.Windows.Forms;
using System.Drawing;

namespace PaletteConverter
{
    public class Resize : PCommand
    {
        #region required functions
        public string Name { get { return "&Resize Palette"; } }
        public string Menu { get { return "&Tools"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.None; } }
        #endregion

        public void Run()
        {
            int newSize = PaletteResizer.ShowResizeDialog(GlobalData.LoadedPalette.Contents.Count);
            StoredPalette newPal = new StoredPalette();
            // For example, a palette of 4 colours resized to 6 keeps all four and adds two whites.
            // Resized to 2, it keeps only the first two.
            for (int i = 0; i < newSize; i++)
            {
                if (i < GlobalData.LoadedPalette.Contents.Count)
                {
                    newPal.Contents.Add(GlobalData.LoadedPalette.Contents[i]);
                }
                else
                {
                    newPal.Contents.Add(Color.White);
                }
            }
            GlobalData.LoadedPalette = newPal;
            GlobalData.UpdateHistory();
        }
    }
}
