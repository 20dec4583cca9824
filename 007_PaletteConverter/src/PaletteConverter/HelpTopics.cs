/*
 * A Help-menu command that logs the action and then opens the help web address through
 * Process.Start. It has no icon or shortcut.
 */
using PaletteConverter.Properties;
using System.Windows.Forms;
using System.Drawing;

namespace PaletteConverter
{
    public class HelpTopics : PCommand
    {
        #region required functions
        public string Name { get { return "Help &Topics"; } }
        public string Menu { get { return "&Help"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.None; } }
        #endregion

        public void Run()
        {
            GlobalData.LogAction("Viewed help topics.");
            System.Diagnostics.Process.Start("http://palconv.example/");
        }
    }
}
