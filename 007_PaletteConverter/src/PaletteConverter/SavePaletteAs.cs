/*
 * A File-menu command that asks for a path with a save dialog filtered by
 * FormatDirectory.FormatString(true). It stores the chosen path as both LoadedFile and
 * LastLoadedFile, then saves through SavePalette.DoSavePalette. Cancelling the dialog leaves the
 * paths and the palette unchanged.
 */
using PaletteConverter.Properties;
using System.Windows.Forms;
using System.Drawing;

namespace PaletteConverter
{
    public class SavePaletteAs : PCommand
    {
        #region required functions
        public string Name { get { return "Save &As"; } }
        public string Menu { get { return "&File"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.None; } }
        #endregion

        public static void DoSavePaletteAs()
        {
            SaveFileDialog SFD = new SaveFileDialog();
            SFD.Title = "Save Palette As...";
            SFD.Filter = FormatDirectory.FormatString(true);
            if (SFD.ShowDialog() != DialogResult.OK)
            {
                SFD.Dispose();
                return;
            }
            GlobalData.LoadedFile = SFD.FileName;
            GlobalData.LastLoadedFile = SFD.FileName;
            SFD.Dispose();
            // LoadedFile is now set, so DoSavePalette writes the file instead of coming back here.
            SavePalette.DoSavePalette();
        }
        public void Run()
        {
            DoSavePaletteAs();
        }
    }
}
