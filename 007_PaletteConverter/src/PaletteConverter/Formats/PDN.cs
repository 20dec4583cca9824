/*
 * Reads and writes palettes as plain text under the txt extension, with one hex colour per line.
 * Loading strips ';' comments, splits the text into lines and parses each line of at least eight
 * characters. Saving writes each colour as eight ARGB hex digits followed by a newline.
 */
using System;
using System.IO;

namespace PaletteConverter.Formats
{
    public class PDN : PFormat
    {
        #region Information
        string PFormat.Description { get { return "Paint.NET Palettes"; } }
        string PFormat.Extension { get { return "txt"; } }
        bool PFormat.SupportsLoading { get { return true; } }
        bool PFormat.SupportsSaving { get { return true; } }

        #endregion
        #region Methods

        StoredPalette PFormat.LoadPalette(string path)
        {
            StoredPalette loadedPal = new StoredPalette();
            string code = File.ReadAllText(path);
            code = Helpers.PDNRemovePaletteComments(code);
            string[] codeCols = Helpers.GetPaletteCodeColours(code);
            for (int i = 0; i < codeCols.Length; i++)
            {
                if (!String.IsNullOrEmpty(codeCols[i]))
                {
                    // Lines shorter than eight characters are skipped. A Windows line end leaves a
                    // trailing '\r', so "FF00FF00\r" passes this test and Trim removes the '\r'
                    // before parsing.
                    if (codeCols[i].Length >= 8)
                    {
                        loadedPal.Contents.Add(Helpers.ColourFromHex(codeCols[i].Trim()));
                    }
                }
            }
            return loadedPal;
        }

        void PFormat.SavePalette(string path, StoredPalette palette)
        {
            string code = "";
            for (int i = 0; i < palette.Contents.Count; i++)
            {
                code += Helpers.HexFromColour(palette.Contents[i]) + "\n";
            }
            File.WriteAllText(path, code);
        }

        #endregion
    }
}
