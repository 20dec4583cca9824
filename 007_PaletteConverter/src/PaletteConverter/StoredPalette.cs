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
    }
}
