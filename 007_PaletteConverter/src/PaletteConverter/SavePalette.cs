/*
 * A File-menu command, bound to Ctrl+S, that writes the loaded palette to LoadedFile using the
 * format matched by its extension, then clears the unsaved flag. Without a LoadedFile it defers to
 * Save As, which sets the path and calls back here.
 */
using PaletteConverter.Properties;
using System.Windows.Forms;
using System.Drawing;

namespace PaletteConverter
{
    public class SavePalette : PCommand
    {
        #region required functions
        public string Name { get { return "&Save"; } }
        public string Menu { get { return "&File"; } }
        public bool SucceedsSeperator { get { return true; } }
        public Image Icon { get { return Resources.savefile; } }
        public Keys Shortcut { get { return Keys.S | Keys.Control; } }
        #endregion

        public static void DoSavePalette()
        {
            if (GlobalData.LoadedFile != null)
            {
                int extId = Helpers.ExtensionIdFromFileName(GlobalData.LoadedFile);
                // An unmatched extension shows an error and returns, leaving the palette marked
                // unsaved.
                if (extId == -1) { UiMessageBox.ShowErrorMessage(ErrorCodes.UnknownExtension); return; }
                FormatDirectory.Formats[extId].SavePalette(GlobalData.LoadedFile, GlobalData.LoadedPalette);
                GlobalData.UnSaved = false;
                GlobalData.LogAction("Saved palette: " + GlobalData.LastLoadedFile);
            }
            else
            {
                SavePaletteAs.DoSavePaletteAs();
            }
        }
        public void Run()
        {
            DoSavePalette();
        }
    }
}
