using System;
using System.Configuration;
using System.Drawing;
using System.Net;
using System.Windows.Forms;

namespace PaletteConverter
{
    public class UpdateCheck : PCommand
    {
        #region required functions
        public string Name { get { return "Check for &Updates"; } }
        public string Menu { get { return "&Help"; } }
        public bool SucceedsSeperator { get { return false; } }
        public Image Icon { get { return null; } }
        public Keys Shortcut { get { return Keys.None; } }
        #endregion

        /// <summary>
        /// The address of the file that holds the newest version number: the setting UpdateUrl in
        /// the program's config file.
        /// </summary>
        public static string Address = ConfigurationManager.AppSettings["UpdateUrl"];

        /// <summary>
        /// Reads the newest version from the site and tells whether it is newer than this one;
        /// when the site cannot be reached it shows CouldNotConnect.
        /// </summary>
        public void Run()
        {
            string newest;
            try
            {
                using (WebClient client = new WebClient())
                    newest = client.DownloadString(Address).Trim();
            }
            catch (WebException)
            {
                UiMessageBox.ShowErrorMessage(ErrorCodes.CouldNotConnect);
                return;
            }
            GlobalData.LogAction("Newest version: " + newest);
            string message = new Version(newest) > new Version(GlobalData.Version)
                ? "PaletteConverter " + newest + " is out; this is " + GlobalData.Version + "."
                : "PaletteConverter " + GlobalData.Version + " is up to date.";
            MessageBox.Show(message, "PaletteConverter", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }
}
