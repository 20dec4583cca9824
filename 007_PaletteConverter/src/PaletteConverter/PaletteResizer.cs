using System.Windows.Forms;

namespace PaletteConverter
{
    /// <summary>
    /// Point for the other .dll to call the resize UI
    /// </summary>
    public static class PaletteResizer
    {
        /// <summary>
        /// Returns the new size only on OK; any other result hands back oldSize unchanged.
        /// </summary>
        public static int ShowResizeDialog(int oldSize)
        {
            using (ResizePalette RP = new ResizePalette())
            {
                RP.Size = oldSize;
                if (RP.ShowDialog() == DialogResult.OK)
                {
                    return RP.Size;
                }

                else
                {
                    return oldSize;
                }
            }
        }
    }
}
