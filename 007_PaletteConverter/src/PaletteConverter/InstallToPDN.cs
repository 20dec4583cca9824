using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace PaletteConverter
{
    public class InstallToPDN : PCommand
    {
        #region required functions
        public string Name { get { return "&Install to Paint.NET"; } }
        public string Menu { get { return "&Tools"; } }
        public bool SucceedsSeperator { get { return true; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.None; } }
        #endregion

        /// <summary>
        /// Paint.NET's palettes folder, under the user's documents.
        /// </summary>
        public static string PalettesFolder
        {
            get
            {
                return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
                    Path.Combine("Paint.NET User Files", "Palettes"));
            }
        }

        /// <summary>
        /// Writes the palette in the Paint.NET format into the editor's palettes folder, named after
        /// the loaded file (Untitled when there is none), and returns where it went.
        /// </summary>
        public static string DoInstallToPDN()
        {
            Directory.CreateDirectory(PalettesFolder);
            string name = GlobalData.LoadedFile == null ? "Untitled" : Path.GetFileNameWithoutExtension(GlobalData.LoadedFile);
            string path = Path.Combine(PalettesFolder, name + ".txt");
            FormatDirectory.Formats[FormatDirectory.MatchExtension("txt")].SavePalette(path, GlobalData.LoadedPalette);
            GlobalData.LogAction("Installed palette to " + path);
            return path;
        }

        public void Run()
        {
            string path = DoInstallToPDN();
            MessageBox.Show("The palette is installed as " + path + ". Paint.NET lists it the next time it starts.",
                "PaletteConverter", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }
}
