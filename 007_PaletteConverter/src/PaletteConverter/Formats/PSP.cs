using System;
using System.Drawing;
using System.IO;
using System.Text;

namespace PaletteConverter.Formats
{
    /// <summary>
    /// Paint Shop Pro palettes: the JASC-PAL text, a header line, a version line, a count line,
    /// then one "R G B" line per colour.
    /// </summary>
    public class PSP : PFormat
    {
        #region Information
        string PFormat.Description { get { return "Paint Shop Pro Palettes"; } }
        string PFormat.Extension { get { return "pal"; } }
        bool PFormat.SupportsLoading { get { return true; } }
        bool PFormat.SupportsSaving { get { return true; } }
        #endregion

        #region Methods
        StoredPalette PFormat.LoadPalette(string path)
        {
            string[] lines = File.ReadAllLines(path);
            if (lines.Length < 3 || lines[0].Trim() != "JASC-PAL")
            {
                throw new InvalidDataException(path + " is not a JASC-PAL palette.");
            }
            StoredPalette loadedPal = new StoredPalette();
            int count = int.Parse(lines[2].Trim());
            for (int i = 3; i < 3 + count && i < lines.Length; i++)
            {
                string[] rgb = lines[i].Split(new char[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                loadedPal.Contents.Add(Color.FromArgb(int.Parse(rgb[0]), int.Parse(rgb[1]), int.Parse(rgb[2])));
            }
            return loadedPal;
        }

        /// <summary>
        /// The format has no alpha, so it is dropped.
        /// </summary>
        void PFormat.SavePalette(string path, StoredPalette palette)
        {
            StringBuilder code = new StringBuilder("JASC-PAL\r\n0100\r\n" + palette.Contents.Count + "\r\n");
            foreach (Color colour in palette.Contents)
            {
                code.Append(colour.R + " " + colour.G + " " + colour.B + "\r\n");
            }
            File.WriteAllText(path, code.ToString());
        }
        #endregion
    }
}
