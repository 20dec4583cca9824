/*
 * Tools menu command that puts a random colour into the selected palette entry. It then refreshes
 * listeners, marks the palette unsaved and logs the new colour.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace PaletteConverter
{
    public class RandomColour : PCommand
    {
        // plugin info
        public string Name { get { return "&Random Colour"; } }
        public string Menu { get { return "&Tools"; } }
        public bool SucceedsSeperator { get { return true; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.None; } }
        /// <summary>
        /// Changes the current colour to a random one.
        /// </summary>
        public void Run()
        {
            Random random = new Random();
            StoredPalette oldPalette = GlobalData.LoadedPalette;
            // Random.Next(255) returns a value from 0 to 254, so no channel ever reaches 255. A
            // new Random is created on each run.
            oldPalette.Contents[GlobalData.SelectedIndex] = Color.FromArgb(
                random.Next(255),
                random.Next(255),
                random.Next(255));
            GlobalData.LoadedPalette = oldPalette;
            // Setting SelectedIndex to itself still runs its setter, which raises
            // SelectedIndexChanged. Views of the selected colour then refresh.
            GlobalData.SelectedIndex = GlobalData.SelectedIndex;
            GlobalData.UnSaved = true;
            GlobalData.LogAction("Random colour: " + oldPalette.Contents[GlobalData.SelectedIndex].ToString());
        }
    }
}
