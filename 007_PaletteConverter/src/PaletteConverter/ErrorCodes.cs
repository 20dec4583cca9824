using System.Windows.Forms;

namespace PaletteConverter
{
    /// <summary>
    /// Human readable error code enum as opposed to having the numbers memorized.
    /// </summary>
    public enum ErrorCodes { UnknownExtension = 0, UnknownCommand = 1, CouldNotConnect = 2 }
}
