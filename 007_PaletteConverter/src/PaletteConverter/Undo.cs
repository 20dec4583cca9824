using System.Windows.Forms;

namespace PaletteConverter
{
    public class Undo : PCommand
    {
        // plugin info
        public string Name { get { return "&Undo"; } }
        public string Menu { get { return "&Edit"; } }
        public bool SucceedsSeperator { get { return false; } }
        public System.Drawing.Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.Z | Keys.Control; } }
        /// <summary>
        /// Undoes the last change.
        /// </summary>
        public void Run()
        {
            // Position 0 is the oldest snapshot, so there is nothing further back.
            if (GlobalData.HistoryPos == 0)
            {
                return;
            }
            // Later snapshots stay in History for Redo until the next UpdateHistory drops them.
            // The palette is a copy, so edits made in place leave the snapshot untouched.
            GlobalData.HistoryPos--;
            GlobalData.LoadedPalette = GlobalData.History[GlobalData.HistoryPos].Copy();
        }
    }
}
