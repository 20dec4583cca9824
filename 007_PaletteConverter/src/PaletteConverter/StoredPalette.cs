using System.Collections.Generic;
using System.Drawing;

namespace PaletteConverter
{
    /// <summary>
    /// A palette: its colours in order. The formats load and save it, and GlobalData holds the one
    /// being edited.
    /// </summary>
    public class StoredPalette
    {
        public List<Color> Contents = new List<Color>();

        /// <summary>
        /// A palette with the same colours in a list of its own, so edits made in place to one leave
        /// the other untouched.
        /// </summary>
        public StoredPalette Copy()
        {
            return new StoredPalette { Contents = new List<Color>(Contents) };
        }
    }
}
