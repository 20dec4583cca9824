/*
 * Static utilities shared by the commands and formats: extension lookup against FormatDirectory,
 * text-palette parsing, conversion between hex and Color, blank palette creation, point offsets
 * and hex colour validation. Loading runs PDNRemovePaletteComments, then GetPaletteCodeColours,
 * then ColourFromHex on each line. Saving uses HexFromColour, whose eight-digit output
 * ColourFromHex reads back.
 */
using System;
using System.Globalization;
using System.Windows.Forms;
using System.Drawing;

namespace PaletteConverter
{
    public static class Helpers
    {
        public static string ExtensionFromFileName(string FileName)
        {
            // Takes the text after the last dot, so "pal.txt" gives "txt". With no dot,
            // LastIndexOf gives -1, start becomes 0 and the whole name is returned. ToLower
            // affects only the search, not the returned text.
            int start = FileName.ToLower().LastIndexOf(".") + 1;
            return FileName.Substring(start);
        }

        public static int ExtensionIdFromFileName(string FileName)
        {
            string ext = ExtensionFromFileName(FileName);
            // Callers treat a result of -1 as an unknown extension.
            return FormatDirectory.MatchExtension(ext);
        }

        public static string PDNRemovePaletteComments(string code)
        {
            string result = "";
            bool inComment = false;
            for (int i = 0; i < code.Length; i++)
            {
                // A ';' starts a comment that runs to the end of its line. The '\n' itself is kept
                // because the flag clears before the check, so line breaks survive for splitting.
                if (code[i] == ';')
                {
                    inComment = true;
                }
                else if (code[i] == '\n')
                {
                    inComment = false;
                }
                if (!inComment)
                {
                    result += code[i].ToString();
                }
            }
            return result;
        }

        /// <summary>
        /// Splits palette code into its entries, one a line; line ends and blank lines stay for
        /// the caller to trim and skip.
        /// </summary>
        public static string[] GetPaletteCodeColours(string code)
        {
            return code.Split('\n');
        }

        public static Color ColourFromHex(string hex)
        {
            // Eight digits are read as AARRGGBB, so "FF102030" gives alpha 255, red 16, green 32
            // and blue 48. Otherwise the first six digits are read as RRGGBB and the colour is
            // opaque.
            if (hex.Length == 8)
            {
                return Color.FromArgb(
                    int.Parse(hex.Substring(0, 2), NumberStyles.HexNumber),
                    int.Parse(hex.Substring(2, 2), NumberStyles.HexNumber),
                    int.Parse(hex.Substring(4, 2), NumberStyles.HexNumber),
                    int.Parse(hex.Substring(6, 2), NumberStyles.HexNumber));
            }
            return Color.FromArgb(
                int.Parse(hex.Substring(0, 2), NumberStyles.HexNumber),
                int.Parse(hex.Substring(2, 2), NumberStyles.HexNumber),
                int.Parse(hex.Substring(4, 2), NumberStyles.HexNumber));
        }

        public static string HexFromColour(Color colour)
        {
            string a = colour.A.ToString("X");
            string r = colour.R.ToString("X");
            string g = colour.G.ToString("X");
            string b = colour.B.ToString("X");
            // Single-digit components are padded to two characters, so alpha 255 and red 5 start
            // "FF05". The result is always eight digits.
            if (a.Length == 1) { a = "0" + a; }
            if (r.Length == 1) { r = "0" + r; }
            if (g.Length == 1) { g = "0" + g; }
            if (b.Length == 1) { b = "0" + b; }
            return a + r + g + b;
        }

        public static StoredPalette CreateEmptyPalette(int coloursCount)
        {
            StoredPalette palette = new StoredPalette();
            for (int i = 0; i < coloursCount; i++)
            {
                palette.Contents.Add(Color.White);
            }
            return palette;
        }

        public static Point OffsetPoint(Point source, int offx, int offy)
        {
            return new Point(source.X + offx, source.Y + offy);
        }

        public static Point OffsetPoint(Point source, int offset)
        {
            return OffsetPoint(source, offset, offset);
        }

        /// <summary>
        /// Whether the text is # and six or eight hex digits.
        /// </summary>
        public static bool IsHexColour(string hexcol)
        {
            if (string.IsNullOrEmpty(hexcol)) { return false; }
            string text = hexcol.ToUpper();
            if (text[0] != '#') { return false; }
            text = text.Substring(1);
            if (text.Length != 6 && text.Length != 8) { return false; }
            for (int i = 0; i < text.Length; i++)
            {
                if ("0123456789ABCDEF".IndexOf(text[i]) == -1) { return false; }
            }
            return true;
        }
    }
}
