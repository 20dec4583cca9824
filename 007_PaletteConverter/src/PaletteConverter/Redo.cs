/*
 * An Edit-menu command, bound to Ctrl+Y, that steps forward one entry in the undo history and
 * loads a copy of that snapshot. It does nothing when already at the newest entry.
 */
using PaletteConverter.Properties;
using System.Windows.Forms;
using System.Drawing;

namespace PaletteConverter
{
    public class Redo : PCommand
    {
        #region required functions
        public string Name { get { return "&Redo"; } }
        public string Menu { get { return "&Edit"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.Y | Keys.Control; } }
        #endregion

        public void Run()
        {
            if (GlobalData.HistoryPos == GlobalData.History.Count - 1) { return; }
            GlobalData.HistoryPos++;
            GlobalData.LoadedPalette = GlobalData.History[GlobalData.HistoryPos].Copy();
        }
    }
}
