/*
 * Builds a DNG file byte by byte for other tests. A list of TIFF tags, each with a type and its
 * values, is written as one little-endian image file directory. Values longer than four bytes go
 * to an extra area after the directory, and the raw 16-bit mosaic follows. The extra area opens
 * with an EXIF block that one tag points to, and another tag is rewritten to point at the pixel
 * data. Pack turns each tag's numbers into bytes of that tag's type.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Tests
{
    /// <summary>
    /// Writes a small DNG: a 16-bit RGGB mosaic, 48 x 32, red-heavy on the left half and
    /// blue-heavy on the right, from the camera "Testmaker CFA 32" (ISO 200, 1/250 s, f/2.8, 50 mm).
    /// </summary>
    public static class Dng
    {
        public const int Width = 48, Height = 32;

        public static void Write(string path)
        {
            // Entries are listed in ascending tag order, as a TIFF directory requires.
            List<object[]> tags = new List<object[]>();
            // tag, TIFF type (1 byte, 2 ascii, 3 short, 4 long, 5 rational, 10 srational), values
            tags.Add(new object[] { 254, 4, new long[] { 0 } });
            tags.Add(new object[] { 256, 4, new long[] { Width } });
            tags.Add(new object[] { 257, 4, new long[] { Height } });
            tags.Add(new object[] { 258, 3, new long[] { 16 } });
            tags.Add(new object[] { 259, 3, new long[] { 1 } });
            tags.Add(new object[] { 262, 3, new long[] { 32803 } });
            tags.Add(new object[] { 271, 2, "Testmaker" });
            tags.Add(new object[] { 272, 2, "CFA 32" });
            tags.Add(new object[] { 273, 4, new long[] { 0 } });
            tags.Add(new object[] { 274, 3, new long[] { 1 } });
            tags.Add(new object[] { 277, 3, new long[] { 1 } });
            tags.Add(new object[] { 278, 4, new long[] { Height } });
            tags.Add(new object[] { 279, 4, new long[] { Width * Height * 2 } });
            tags.Add(new object[] { 284, 3, new long[] { 1 } });
            tags.Add(new object[] { 33421, 3, new long[] { 2, 2 } });
            tags.Add(new object[] { 33422, 1, new long[] { 0, 1, 1, 2 } });
            // {1, 250} is one rational, 1/250.
            tags.Add(new object[] { 33434, 5, new long[] { 1, 250 } });
            tags.Add(new object[] { 33437, 5, new long[] { 28, 10 } });
            tags.Add(new object[] { 34665, 4, new long[] { 0 } });
            tags.Add(new object[] { 37386, 5, new long[] { 50, 1 } });
            tags.Add(new object[] { 50706, 1, new long[] { 1, 4, 0, 0 } });
            tags.Add(new object[] { 50708, 2, "Testmaker CFA 32" });
            tags.Add(new object[] { 50714, 4, new long[] { 0 } });
            tags.Add(new object[] { 50717, 4, new long[] { 4095 } });
            // 18 numbers, read in pairs as 9 signed rationals.
            tags.Add(new object[] { 50721, 10, new long[] { 1, 1, 0, 1, 0, 1, 0, 1, 1, 1, 0, 1, 0, 1, 0, 1, 1, 1 } });
            // Six numbers, read as three rationals.
            tags.Add(new object[] { 50728, 5, new long[] { 1, 1, 1, 1, 1, 1 } });
            tags.Add(new object[] { 50778, 3, new long[] { 21 } });

            // An entry count of 2 bytes, 12 bytes per entry and a 4-byte next-directory offset;
            // with 27 tags that is 330 bytes, so the extra area starts at 338.
            int ifdSize = 2 + tags.Count * 12 + 4;
            int extraStart = 8 + ifdSize;
            // The EXIF block comes first in the extra data: one entry, ISO 200.
            MemoryStream extra = new MemoryStream();
            BinaryWriter exif = new BinaryWriter(extra);
            exif.Write((short)1);
            exif.Write((ushort)34855);
            exif.Write((short)3);
            exif.Write(1);
            exif.Write(200);
            exif.Write(0);
            // 512 bytes are set aside for the extra area, so the pixels start at 850; if the EXIF
            // block and the out-of-line values grew past 512 bytes, the padding below would get a
            // negative size and throw.
            int pixelStart = extraStart + 512;
            BinaryWriter file = new BinaryWriter(File.Create(path));
            // II marks little-endian byte order, matching what BinaryWriter writes; '*' and a zero
            // byte form the 42 that follows it.
            file.Write(Encoding.ASCII.GetBytes("II*\0"));
            // The directory starts right after this 8-byte header.
            file.Write(8);
            file.Write((short)tags.Count);
            foreach (object[] tag in tags)
            {
                int type = (int)tag[1];
                // Strings get a closing zero byte, so "CFA 32" takes 7 bytes and goes out of line.
                byte[] bytes = tag[2] is string ? Encoding.ASCII.GetBytes((string)tag[2] + "\0") : Pack(type, (long[])tag[2]);
                // The placeholder 0 is replaced by the real pixel offset; both replacements are 4
                // bytes, so they stay inline.
                if ((int)tag[0] == 273) bytes = BitConverter.GetBytes(pixelStart);
                if ((int)tag[0] == 34665) bytes = BitConverter.GetBytes(extraStart);
                // The count is in values of the type: rationals are 8 bytes, shorts 2, longs 4,
                // and bytes and ASCII 1. For example, the 18 numbers of tag 50721 pack into 72
                // bytes, giving a count of 9.
                int count = type == 5 || type == 10 ? bytes.Length / 8 : type == 3 ? bytes.Length / 2 : type == 4 ? bytes.Length / 4 : bytes.Length;
                file.Write((ushort)(int)tag[0]);
                file.Write((short)type);
                file.Write(count);
                // Values of up to 4 bytes sit in the entry itself, padded with zeros; longer ones
                // go at the current end of the extra area, and the entry holds that offset.
                if (bytes.Length <= 4)
                {
                    file.Write(bytes);
                    file.Write(new byte[4 - bytes.Length]);
                }
                else
                {
                    file.Write(extraStart + (int)extra.Length);
                    extra.Write(bytes, 0, bytes.Length);
                }
            }
            // A zero next-directory offset ends the directory chain.
            file.Write(0);
            file.Write(extra.ToArray());
            // Zero padding up to pixelStart.
            file.Write(new byte[pixelStart - extraStart - extra.Length]);
            for (int y = 0; y < Height; y++)
            {
                for (int x = 0; x < Width; x++)
                {
                    // 0 at an even row and column (red in RGGB), 1 on the two green sites, 2 at an
                    // odd row and column (blue).
                    int colour = (y & 1) + (x & 1);
                    bool left = x < Width / 2;
                    // Green is 1200 everywhere. A red site reads 3500 on the left half and 400 on
                    // the right, and a blue site the other way round. For example, (0, 0) is red
                    // on the left: colour is 0 and left is true, giving 3500.
                    file.Write((ushort)(colour == 1 ? 1200 : (colour == 0) == left ? 3500 : 400));
                }
            }
            file.Close();
        }

        private static byte[] Pack(int type, long[] values)
        {
            MemoryStream bytes = new MemoryStream();
            foreach (long v in values)
            {
                // Rationals are packed as one 4-byte integer per number, so a numerator and
                // denominator take 8 bytes together.
                if (type == 1) bytes.WriteByte((byte)v);
                else if (type == 3) bytes.Write(BitConverter.GetBytes((ushort)v), 0, 2);
                else bytes.Write(BitConverter.GetBytes((int)v), 0, 4);
            }
            return bytes.ToArray();
        }
    }
}
