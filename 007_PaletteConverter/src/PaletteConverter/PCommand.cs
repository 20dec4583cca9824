using System.IO;
using System.Drawing;
using System.Windows.Forms;

namespace PaletteConverter
{
    /// <summary>
    /// Interface for most commands, Such as Opening, Saving, etc.
    /// </summary>
    public interface PCommand
    {
        /// <summary>
        /// Should support & as underscore
        /// </summary>
        string Name { get; }
        /// <summary>
        /// EX: "File" Display order: Main elements shifted right back one
        /// </summary>
        string Menu { get; }
        /// <summary>
        /// Add a seperator before this elements
        /// </summary>
        bool SucceedsSeperator { get; }
        /// <summary>
        /// Can just return null
        /// </summary>
        Image Icon { get; }
        /// <summary>
        /// Keys.None means no shortcut. Combine modifiers with bitwise or, as in Keys.Z |
        /// Keys.Control.
        /// </summary>
        Keys Shortcut { get; }
        /// <summary>
        /// This is the codeblock that will be ran by the command. there are globals availible for accessing information about the currently loaded pallette
        /// </summary>
        void Run();
    }
}
