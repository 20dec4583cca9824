using System.Drawing;
using System.Windows.Forms;
using PaletteConverter.Properties;

namespace PaletteConverter
{
    public class Paste : PCommand
    {
        // plugin info
        public string Name { get { return "&Paste"; } }
        public string Menu { get { return "&Edit"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return Resources.paste; } }
        public Keys Shortcut { get { return Keys.V | Keys.Control; } }
        /// <summary>
        /// Puts the clipboard's colour into the current place, when it holds # and a hex colour.
        /// Like Cut, it marks the palette unsaved and adds it to the history.
        /// </summary>
        public void Run()
        {
            if (!Helpers.IsHexColour(Clipboard.GetText())) { return; }
            StoredPalette tmpPalette = GlobalData.LoadedPalette;
            tmpPalette.Contents[GlobalData.SelectedIndex] = Helpers.ColourFromHex(Clipboard.GetText().Substring(1));
            GlobalData.LoadedPalette = tmpPalette;
            GlobalData.SelectedIndex = GlobalData.SelectedIndex;
            GlobalData.UnSaved = true;
            GlobalData.UpdateHistory();
            GlobalData.LogAction("Pasted colour " + GlobalData.SelectedColour.ToString());
        }
    }
}
