namespace PaletteConverter
{
    /// <summary>
    /// Interface for file formats. Just pass a StoredPalette as an Input and output.
    /// </summary>
    public interface PFormat
    {
        string Description { get; }
        /// <summary>
        /// Give it without a dot; FormatDirectory adds "*." and compares it case-insensitively.
        /// </summary>
        string Extension { get; }
        bool SupportsSaving { get; }
        bool SupportsLoading { get; }
        StoredPalette LoadPalette(string path);
        void SavePalette(string path, StoredPalette palette);
    }
}
