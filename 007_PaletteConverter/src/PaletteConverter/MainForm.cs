/*
 * Builds the main window's behaviour around shared state in GlobalData. The constructor fills the
 * menu bar from CommandDirectory.Commands, subscribes to GlobalData change events and then opens
 * the file named on the command line or starts a new palette. Menu clicks are routed back to a
 * command by matching its display text. The colour picker and palette selection stay in step
 * through GlobalData.SelectedIndex and GlobalData.LoadedPalette. Closing asks about unsaved work,
 * and an unhandled UI-thread exception offers a crash report by mail before exiting.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using PaletteConverter.Controls;

namespace PaletteConverter
{
    public partial class MainForm : Form
    {
        /// <summary>
        /// Replaced by CommandDirectory.Commands in PopulateMenu; menuItem_Click searches this
        /// list.
        /// </summary>
        private List<PCommand> Commands = new List<PCommand>();

        public MainForm(string[] args)
        {
            InitializeComponent();
            GlobalData.Version = this.ProductVersion;

            // Handlers are attached before the palette is opened or created below, so title or
            // selection events raised during that step reach them.
            Application.ThreadException +=
                new ThreadExceptionEventHandler(Application_ThreadException);
            GlobalData.TitleDependencyChanged +=
                new EventHandler(GlobalData_TitleDependencyChanged);
            GlobalData.SelectedIndexChanged +=
                new EventHandler(GlobalData_SelectedIndexChanged);

            PopulateMenu();

            //are we opening a file from commandline args?
            if (args.Length > 0) OpenPalette.DoOpenPalette(args[0]);
            else NewPalette.DoNewPalette();

            // Runs the column layout once at startup so the palette fits the container before any
            // real resize.
            MainForm_Resize(this, new EventArgs());

        }

        private void MainForm_Load(object sender, EventArgs e)
        {
            //Let know we've loaded, useful for logging which parts of application failed to initialize
            GlobalData.LogAction("Main form loaded.");

        }

        /// <summary>
        /// Returns the index of the last top-level item whose text equals name, or -1 if none
        /// matches.
        /// </summary>
        private int FindMainMenuItem(string name)
        {
            // sift through menus and return a match
            int match = -1;
            for (int i = 0; i < mainMenu.Items.Count; i++)
            {
                if (mainMenu.Items[i].Text == name)
                {
                    match = i;
                }
            }
            return match;
        }

        private void PopulateMenu()
        {
            //Build main menu from PCommands
            Commands = CommandDirectory.Commands;

            //go through and add menus as we need them
            for (int i = 0; i < Commands.Count; i++)
            {
                // Top-level menus appear in the order their first command occurs; later commands
                // with the same Menu text join that menu.
                int menu = FindMainMenuItem(Commands[i].Menu);
                if (menu == -1)
                {
                    mainMenu.Items.Add(Commands[i].Menu);
                    menu = FindMainMenuItem(Commands[i].Menu);
                    if (menu == -1) throw new Exception("PopulateMenu AddMenu Fail");
                }

                // The cast relies on MenuStrip creating a ToolStripMenuItem when Items.Add is
                // given a string.
                ToolStripMenuItem mi = (ToolStripMenuItem)mainMenu.Items[menu];
                // The separator goes before this command's item, splitting it from the items added
                // earlier.
                if (Commands[i].SucceedsSeperator) mi.DropDownItems.Add(new ToolStripSeparator());
                ToolStripMenuItem trsi = new ToolStripMenuItem();
                trsi.Text = Commands[i].Name;
                if (Commands[i].Shortcut != Keys.None) trsi.ShortcutKeys = Commands[i].Shortcut;
                if (Commands[i].Icon != null) trsi.Image = Commands[i].Icon;
                trsi.Click += new EventHandler(menuItem_Click);
                mi.DropDownItems.Add(trsi);
            }

        }

        /// <summary>
        /// The command is found by its Name matching the clicked item's text; with duplicate names
        /// the last match runs.
        /// </summary>
        private void menuItem_Click(object sender, EventArgs e)
        {
            string menuName = ((ToolStripMenuItem)sender).Text;

            int match = -1;
            for (int i = 0; i < Commands.Count; i++)
            {
                if (Commands[i].Name == menuName)
                {
                    match = i;
                }
            }
            if (match == -1)
            {
                UiMessageBox.ShowErrorMessage(ErrorCodes.UnknownCommand);
                return;
            }

            Commands[match].Run();

        }

        /// <summary>
        /// For example, a loaded file "C:\pal\a.pal" with unsaved changes gives the title
        /// ProductName + " - (a.pal)*"; with no file it ends in " - Untitled".
        /// </summary>
        private void GlobalData_TitleDependencyChanged(object sender, EventArgs e)
        {
            string sTitle = "";
            if (GlobalData.LoadedFile != null)
            {
                sTitle = " - (" + new FileInfo(GlobalData.LoadedFile).Name + ")";
            }
            else sTitle = " - Untitled";

            if (GlobalData.UnSaved)
                sTitle += "*";

            this.Text = this.ProductName + sTitle;
            GlobalData.LogAction("Title updated to " + this.Text);
        }

        /// <summary>
        /// ForceExit is set first so that the Application.Exit calls below pass through
        /// MainForm_FormClosing without the unsaved-changes prompt.
        /// </summary>
        private void Application_ThreadException(object sender, ThreadExceptionEventArgs e)
        {
            //unhandled exception catcher

            GlobalData.ForceExit = true;

            DialogResult result = MessageBox.Show(this,
                "Sadly PaletteConverter has crashed for one reason or another. " +
                "Sending the author the crash log could help him fix the problem. Send crash log?",
                "PaletteConverter", MessageBoxButtons.OKCancel, MessageBoxIcon.Error);

            // Cancel or closing the box exits without sending anything.
            if (result != DialogResult.OK)
            {
                Application.Exit();
                return;
            }

            string bodyText = "";
            // "%0D%0A" is a percent-encoded line break, since the text goes into a mailto URI
            // body.
            bodyText += "PaletteConverter Crash Log%0D%0A";
            bodyText += "Version: " + GlobalData.Version + "%0D%0A";
            bodyText += "------------------------------------%0D%0A";
            bodyText += "Local Time: " + DateTime.Now.ToString() + "%0D%0A";
            bodyText += "Operating System: " + Environment.OSVersion.ToString() + "%0D%0A";
            bodyText += "Shutting down: " + Environment.HasShutdownStarted.ToString() + "%0D%0A";
            bodyText += "------------------------------------%0D%0A";
            // Appending "" turns a null Source, TargetSite or HelpLink into an empty string before
            // escaping.
            bodyText += "Source: " + Uri.EscapeDataString(e.Exception.Source + "") + "%0D%0A";
            bodyText += "Target Site: " + Uri.EscapeDataString(e.Exception.TargetSite + "") + "%0D%0A";
            bodyText += "Message: " + Uri.EscapeDataString(e.Exception.Message) + "%0D%0A";
            bodyText += "Help Link: " + Uri.EscapeDataString(e.Exception.HelpLink + "") + "%0D%0A";
            bodyText += "------------------------------------%0D%0A";
            bodyText += GlobalData.ActionLog;

            System.Diagnostics.Process.Start(
                "mailto:crash@crashreports.example?subject=PaletteConverter&body=" + bodyText);

            Application.Exit();

        }

        /// <summary>
        /// Yes saves and then closes, No closes without saving, Cancel keeps the form open.
        /// </summary>
        private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            GlobalData.LogAction("Form closing triggered.");

            //if we're closing due to unhandled exception, ignore
            if (GlobalData.ForceExit | e.CloseReason == CloseReason.TaskManagerClosing) return;

            if (GlobalData.UnSaved)
            {
                DialogResult result = UiMessageBox.CloseUnsaved();
                if (result == DialogResult.Yes) SavePalette.DoSavePalette();
                if (result == DialogResult.Cancel) e.Cancel = true;
            }

        }

        /// <summary>
        /// The palette is read, changed at the selected index and assigned back, then marked
        /// unsaved and recorded in the undo history.
        /// </summary>
        private void colourPicker_SelectedColourChanged(object sender, EventArgs e)
        {
            StoredPalette p = GlobalData.LoadedPalette;
            p.Contents[GlobalData.SelectedIndex] = colourPicker.SelectedColour;
            GlobalData.LoadedPalette = p;
            GlobalData.UnSaved = true;
            GlobalData.UpdateHistory();
            GlobalData.LogAction("Colourpicker colour set to " + colourPicker.SelectedColour.ToString());
        }

        /// <summary>
        /// Shows the newly selected palette entry's colour in the picker.
        /// </summary>
        private void GlobalData_SelectedIndexChanged(object sender, EventArgs e)
        {
            //select colourpicker colour
            colourPicker.SelectedColour = GlobalData.LoadedPalette.Contents[GlobalData.SelectedIndex];
            GlobalData.LogAction("Selected palette colour set to " + GlobalData.SelectedIndex.ToString());
        }

        /// <summary>
        /// Each column takes 20px, and one column's width is held back for the right-hand margin.
        /// With the designer width of 512: (512 - 1) / 20 = 25, so HorizColours becomes 24.
        /// </summary>
        private void MainForm_Resize(object sender, EventArgs e)
        {
            //arrange palette columns
            // 10px margin plus 10px spacing on the right of palette
            // 10px margin plus 10px spacing between each palette cell

            int colours = (paletteContainer.Width - 1) / 20; // minus 1 so dropdown of paletteContainer doesn't show scrollbars

            palette.HorizColours = colours - 1;
        }

    }


}
