/*
 * A File-menu command, bound to Ctrl+O, that loads a palette file. Run first offers to save
 * unsaved changes, and Cancel aborts. It then shows a file dialog filtered to the supported
 * formats and passes the chosen path to DoOpenPalette. DoOpenPalette picks the format by
 * extension, loads through it, selects the first colour and restarts the undo history.
 */
using PaletteConverter.Properties;
using System.Windows.Forms;
using System.Drawing;

namespace PaletteConverter
{
    public class OpenPalette : PCommand
    {
        #region required functions
        public string Name { get { return "&Open"; } }
        public string Menu { get { return "&File"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return Resources.openfile; } }
        public Keys Shortcut { get { return Keys.O | Keys.Control; } }
        #endregion

        public static void DoOpenPalette(string fileName)
        {
            int extId = Helpers.ExtensionIdFromFileName(fileName);
            if (extId == -1) { UiMessageBox.ShowErrorMessage(ErrorCodes.UnknownExtension); return; }
            GlobalData.LoadedPalette = FormatDirectory.Formats[extId].LoadPalette(fileName);
            GlobalData.SelectedIndex = 0;
            GlobalData.UnSaved = false;
            // LoadedFile is kept only when the format can also save, so Save on a load-only file
            // goes through Save As. LastLoadedFile keeps the path for logging either way.
            if (FormatDirectory.Formats[extId].SupportsSaving)
            {
                GlobalData.LoadedFile = fileName;
            }
            else
            {
                GlobalData.LoadedFile = null;
            }
            GlobalData.LastLoadedFile = fileName;
            GlobalData.ResetHistory();
            GlobalData.UpdateHistory();
            GlobalData.LogAction("Loaded palette: " + GlobalData.LastLoadedFile);
        }
        public void Run()
        {
            DialogResult result;

            if (GlobalData.UnSaved)
            {
                result = UiMessageBox.CloseUnsaved();
                // Answering No moves on to the file dialog without saving.
                if (result == DialogResult.Yes) { SavePalette.DoSavePalette(); }
                else if (result == DialogResult.Cancel) { return; }
            }

            OpenFileDialog OFD = new OpenFileDialog();
            OFD.Title = "Load Palette";
            OFD.Filter = "All Supported Formats|" + FormatDirectory.GlobalFormatFlag(false) + 
                "|" + FormatDirectory.FormatString(false);

            if (OFD.ShowDialog() != DialogResult.OK)
            {
                return;
            }

            DoOpenPalette(OFD.FileName);
        }
    }
}
