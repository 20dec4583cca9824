/*
 * Shows the program's modal message boxes: an error box whose text is picked by error code, and
 * the question whether to save before closing.
 */
using System.Windows.Forms;

namespace PaletteConverter
{
    /// <summary>
    /// The message boxes the commands show.
    /// </summary>
    public static class UiMessageBox
    {
        public static void ShowErrorMessage(ErrorCodes code)
        {
            string message;
            switch (code)
            {
                case ErrorCodes.UnknownExtension:
                    message = "PaletteConverter does not know this file's extension. It reads and writes " +
                        FormatDirectory.GlobalFormatFlag(false) + " files.";
                    break;
                case ErrorCodes.UnknownCommand:
                    message = "PaletteConverter does not know this command.";
                    break;
                // Any code not matched above, CouldNotConnect among them, gets the connection
                // text.
                default:
                    message = "PaletteConverter could not connect to its site. Check your connection and try again.";
                    break;
            }
            // Logged before Show, which blocks until the user presses OK.
            GlobalData.LogAction("Error message shown: " + code.ToString());
            MessageBox.Show(message, "PaletteConverter", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// Asks whether to save the changes first: Yes, No, or Cancel to keep the palette open.
        /// </summary>
        public static DialogResult CloseUnsaved()
        {
            // With YesNoCancel, closing the box with its close button or Esc also returns Cancel.
            return MessageBox.Show("The palette has unsaved changes. Do you want to save them?",
                "PaletteConverter", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning);
        }
    }
}
