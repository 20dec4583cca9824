using System.Drawing;
using System.Windows.Forms;
using PaletteConverter.Properties;

namespace PaletteConverter
{
    public class Copy : PCommand
    {
        // plugin info
        public string Name { get { return "&Copy"; } }
        public string Menu { get { return "&Edit"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return Resources.copy; } }
        public Keys Shortcut { get { return Keys.C | Keys.Control; } }
        /// <summary>
        /// Copies the current colour to the clipboard as # and its hex, as Cut writes it.
        /// </summary>
        public void Run()
        {
            Clipboard.SetText("#" + Helpers.HexFromColour(GlobalData.SelectedColour));
            GlobalData.LogAction("Copied colour " + GlobalData.SelectedColour.ToString());
        }
    }
}
