using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace PaletteConverter
{
    /// <summary>
    /// Application-wide state. Setters raise their event on every assignment, even of the same
    /// value. Events pass a new object as sender, so handlers must read GlobalData rather than the
    /// sender.
    /// </summary>
    public static class GlobalData
    {
        private static StoredPalette loadedPalette;
        public static StoredPalette LoadedPalette//this is accessable from everwhere and is the one true library
        {
            get
            {
                return loadedPalette;
            }
            set
            {
                loadedPalette = value;
                OnLoadedPaletteChange();
            }
        }
        public static event EventHandler LoadedPaletteChange;//this Eventhandler notifies all parts of the program of change of the loaded palette
        private static void OnLoadedPaletteChange()
        {
            if (LoadedPaletteChange != null)
            {
                LoadedPaletteChange(new object(), new EventArgs());
            }
        }
        private static int selectedIndex;
        /// <summary>
        /// the index of the currently selected colour
        /// </summary>
        public static int SelectedIndex
        {
            get
            {
                return selectedIndex;
            }
            set
            {
                // No range check; SelectedColour throws when the index is outside the palette.
                selectedIndex = value;
                OnSelectedIndexChanged();
            }
        }
        public static event EventHandler SelectedIndexChanged;//this Eventhandler notifies all parts of the program of change of the index
        public static void OnSelectedIndexChanged()//this is called after the index has changed. anything that deals with the index should subscribe to this event
        {
            if (SelectedIndexChanged != null)
            {
                SelectedIndexChanged(new object(), new EventArgs());
            }
        }
        /// <summary>
        /// Snapshots of the palette; HistoryPos marks the current one, and -1 means none yet.
        /// </summary>
        public static List<StoredPalette> History = new List<StoredPalette>();
        public static int HistoryPos = -1;
        public static void UpdateHistory()
        {
            // After an undo, a new change drops the snapshots after the current one, so Redo
            // cannot bring them back; the earlier ones stay for Undo.
            if (HistoryPos < History.Count - 1)//h.lenght-1 is the most future version
            {
                History.RemoveRange(HistoryPos + 1, History.Count - HistoryPos - 1);
            }
            // The colours are copied into a new palette so later in-place edits, as in Cut and
            // RandomColour, leave the snapshot untouched.
            History.Add(loadedPalette.Copy());
            HistoryPos = History.Count - 1;
            LogAction("Updated history. HistoryPos: " + HistoryPos.ToString());
        }
        public static void ResetHistory()
        {
            History.Clear();
            HistoryPos = -1;
        }
        /// <summary>
        /// the file of the palette currently loaded
        /// </summary>
        private static string loadedFile = null;
        public static string LoadedFile
        {
            get
            {
                return loadedFile;
            }
            set
            {
                loadedFile = value;
                OnTitleDependencyChanged();
            }
        }
        /// <summary>
        /// the last file opened
        /// </summary>
        public static string LastLoadedFile = null;
        /// <summary>
        /// marks palette as unsaved, used to title with *
        /// </summary>
        private static bool unSaved = false;
        public static event EventHandler TitleDependencyChanged;
        public static void OnTitleDependencyChanged()//this should be called anytime _UnSaved, loadedFile are set
        {
            if (TitleDependencyChanged != null)
            {
                TitleDependencyChanged(new object(), new EventArgs());
            }
        }
        public static bool UnSaved
        {
            get
            {
                return unSaved;
            }
            set
            {
                unSaved = value;
                OnTitleDependencyChanged();
            }
        }
        /// <summary>
        /// the color at the current index
        /// </summary>
        public static System.Drawing.Color SelectedColour
        {
            get
            {
                // Throws if no palette is loaded or the index is out of range.
                return LoadedPalette.Contents[SelectedIndex];
            }
        }
        public static string Version;
        public static bool ForceExit = false;
        public static void LogAction(string description)
        {
            // DateTime.Now.ToString follows the current culture format.
            ActionLog = ActionLog + DateTime.Now.ToString() + " - ";
            try
            {
                ActionLog += Uri.EscapeDataString(description);
            }
            catch
            {
                ActionLog += "Failed to add description to crash log.";
            }
            // Descriptions are URL-encoded and entries are separated by a URL-encoded CR LF, so
            // the log can be placed in a URL query as it is.
            ActionLog += "%0D%0A";
        }
        public static string ActionLog = "";
    }
}
