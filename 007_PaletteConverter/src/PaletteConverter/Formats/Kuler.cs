using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;
using MiscUtil.Conversion;

namespace PaletteConverter.Formats
{
    /// <summary>
    /// Kuler swatches in Adobe Swatch Exchange files: big-endian, the signature ASEF, a version, a
    /// block count, then blocks of a type, a length and a body. A colour block holds a UTF-16 name,
    /// the colour model and its float values; RGB colours are read, other models and the group
    /// blocks are skipped.
    /// </summary>
    public class Kuler : PFormat
    {
        private const short ColourBlock = 0x0001;
        private static readonly EndianBitConverter Big = new BigEndianBitConverter();

        #region Information
        string PFormat.Description { get { return "Kuler Swatches"; } }
        string PFormat.Extension { get { return "ase"; } }
        bool PFormat.SupportsLoading { get { return true; } }
        bool PFormat.SupportsSaving { get { return true; } }
        #endregion

        #region Methods
        StoredPalette PFormat.LoadPalette(string path)
        {
            byte[] data = File.ReadAllBytes(path);
            if (data.Length < 12 || Encoding.ASCII.GetString(data, 0, 4) != "ASEF")
            {
                throw new InvalidDataException(path + " is not a swatch exchange file.");
            }
            StoredPalette loadedPal = new StoredPalette();
            int blocks = Big.ToInt32(data, 8);
            int pos = 12;
            for (int i = 0; i < blocks; i++)
            {
                short type = Big.ToInt16(data, pos);
                int length = Big.ToInt32(data, pos + 2);
                int body = pos + 6;
                if (type == ColourBlock)
                {
                    int nameChars = Big.ToInt16(data, body);
                    int model = body + 2 + nameChars * 2;
                    if (Encoding.ASCII.GetString(data, model, 4) == "RGB ")
                    {
                        loadedPal.Contents.Add(Color.FromArgb(
                            Channel(Big.ToSingle(data, model + 4)),
                            Channel(Big.ToSingle(data, model + 8)),
                            Channel(Big.ToSingle(data, model + 12))));
                    }
                }
                pos = body + length;
            }
            return loadedPal;
        }

        private static int Channel(float value)
        {
            return (int)Math.Round(Math.Max(0f, Math.Min(1f, value)) * 255);
        }

        /// <summary>
        /// Each colour becomes an RGB block named by its hex; the format has no alpha.
        /// </summary>
        void PFormat.SavePalette(string path, StoredPalette palette)
        {
            List<byte> file = new List<byte>(Encoding.ASCII.GetBytes("ASEF"));
            file.AddRange(Big.GetBytes((short)1));
            file.AddRange(Big.GetBytes((short)0));
            file.AddRange(Big.GetBytes(palette.Contents.Count));
            foreach (Color colour in palette.Contents)
            {
                string name = "#" + Helpers.HexFromColour(colour).Substring(2) + "\0";
                List<byte> block = new List<byte>(Big.GetBytes((short)name.Length));
                block.AddRange(Encoding.BigEndianUnicode.GetBytes(name));
                block.AddRange(Encoding.ASCII.GetBytes("RGB "));
                block.AddRange(Big.GetBytes(colour.R / 255f));
                block.AddRange(Big.GetBytes(colour.G / 255f));
                block.AddRange(Big.GetBytes(colour.B / 255f));
                block.AddRange(Big.GetBytes((short)2));
                file.AddRange(Big.GetBytes(ColourBlock));
                file.AddRange(Big.GetBytes(block.Count));
                file.AddRange(block);
            }
            File.WriteAllBytes(path, file.ToArray());
        }
        #endregion
    }
}
