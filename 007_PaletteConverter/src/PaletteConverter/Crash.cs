/*
 * A Help menu command with no icon or shortcut whose Run logs the choice and then throws a plain
 * Exception every time.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace PaletteConverter
{
    public class Crash : PCommand
    {
        #region required functions
        public string Name { get { return "&Crash"; } }
        public string Menu { get { return "&Help"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.None; } }
        #endregion

        /// <summary>
        /// Throws on purpose, so that the main form's crash reporter shows.
        /// </summary>
        public void Run()
        {
            GlobalData.LogAction("Crash chosen.");
            throw new Exception("Crash chosen from the Help menu.");
        }
    }
}
