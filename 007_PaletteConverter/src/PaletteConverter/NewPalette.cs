/*
 * A File-menu command, bound to Ctrl+N, that replaces the loaded palette with 96 white colours and
 * selects the first. It clears both file paths so that a later save asks for a name, and marks the
 * palette unsaved. It then resets the undo history and records the new state in it.
 */
using PaletteConverter.Properties;
using System.Windows.Forms;
using System.Drawing;

namespace PaletteConverter
{
    public class NewPalette : PCommand
    {
        #region required functions
        public string Name { get { return "&New"; } }
        public string Menu { get { return "&File"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return Resources.newfile; } }
        public Keys Shortcut { get { return Keys.N | Keys.Control; } }
        #endregion

        public static void DoNewPalette()
        {
            GlobalData.LoadedPalette = Helpers.CreateEmptyPalette(96);
            GlobalData.SelectedIndex = 0;
            GlobalData.LoadedFile = null;
            GlobalData.LastLoadedFile = null;
            GlobalData.UnSaved = true;
            GlobalData.ResetHistory();
            GlobalData.UpdateHistory();
            GlobalData.LogAction("Created new palette.");
        }
        public void Run()
        {
            DoNewPalette();
        }
    }
}
