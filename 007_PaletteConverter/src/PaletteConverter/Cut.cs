/*
 * Provides the Edit menu's Cut command. It copies the selected colour to the clipboard as "#" plus
 * its hex text, then sets that entry to white.
 */
using System.Drawing;
using System.Windows.Forms;

using PaletteConverter.Properties;

namespace PaletteConverter
{
    public class Cut : PCommand
    {
        // plugin info
        public string Name { get { return "Cu&t"; } }
        public string Menu { get { return "&Edit"; } }
        public bool SucceedsSeperator { get { return true; } }
        public Image Icon { get { return Resources.cut; } }
        public Keys Shortcut { get { return Keys.X | Keys.Control; } }
        /// <summary>
        /// Cut the current colour.
        /// </summary>
        public void Run()
        {
            Clipboard.SetText("#" + Helpers.HexFromColour(GlobalData.SelectedColour));
            StoredPalette tmpPalette = GlobalData.LoadedPalette;
            tmpPalette.Contents[GlobalData.SelectedIndex] = Color.White;
            // Assigning LoadedPalette raises LoadedPaletteChange so listeners update.
            // UpdateHistory then snapshots the edited palette so Undo can restore the cut colour.
            GlobalData.LoadedPalette = tmpPalette;
            GlobalData.UnSaved = true;
            GlobalData.UpdateHistory();
        }
    }
}
