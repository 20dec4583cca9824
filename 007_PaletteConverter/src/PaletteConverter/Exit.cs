using System.Drawing;
using System.Windows.Forms;

namespace PaletteConverter
{
    public class Exit : PCommand
    {
        #region required functions
        public string Name { get { return "E&xit"; } }
        public string Menu { get { return "&File"; } }
        public bool SucceedsSeperator { get { return true; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.None; } }
        #endregion

        /// <summary>
        /// Closes the program; the main form's FormClosing asks first about unsaved changes.
        /// </summary>
        public void Run()
        {
            GlobalData.LogAction("Exit chosen.");
            Application.Exit();
        }
    }
}
