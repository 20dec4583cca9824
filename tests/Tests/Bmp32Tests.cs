/*
 * Tests the BMP32 file type that MyFileTypeFactory lists first. A 3 x 2 document is saved to a
 * memory stream, its header fields and first pixel bytes are read at fixed offsets, and loading
 * those bytes must give back the same pixels. A second test cuts a saved file short and expects an
 * error box and a 500 x 500 document rather than an exception.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using BMP32_Paint.NET_FileType;
using PaintDotNet;
using Xunit;

namespace Tests
{
    public class Bmp32Tests
    {
        static FileType Bmp32()
        {
            return new MyFileTypeFactory().GetFileTypeInstances()[0];
        }

        [Fact]
        public void SaveWritesHeaderAndBottomUpRowsAndLoadGivesThePixelsBack()
        {
            Document doc = new Document(3, 2);
            // Alpha is 128 + 40x + y, red 10x, green 20y and blue 200, so no two pixels are alike;
            // pixel (1, 0) is fully transparent, to check that alpha 0 survives the round trip.
            doc.Layers.Add(new BitmapLayer(Ui.Picture(3, 2, (x, y) =>
                x == 1 && y == 0 ? Color.FromArgb(0, 0, 0, 0) : Color.FromArgb(128 + x * 40 + y, 10 * x, 20 * y, 200))));
            MemoryStream stream = new MemoryStream();
            Bmp32().Save(doc, stream, null, null, null, false);
            byte[] file = stream.ToArray();

            // Pixel data starts at 0x38, and a 3-pixel row is 12 bytes, already a multiple of 4,
            // so there is no padding: 56 + 24 = 80 bytes.
            Assert.Equal(0x38 + 3 * 2 * 4, file.Length);
            Assert.Equal((byte)'B', file[0]);
            Assert.Equal((byte)'M', file[1]);
            Assert.Equal(file.Length, BitConverter.ToInt32(file, 2));
            Assert.Equal(0x38, BitConverter.ToInt32(file, 10));
            Assert.Equal(3, BitConverter.ToInt32(file, 18));
            Assert.Equal(2, BitConverter.ToInt32(file, 22));
            Assert.Equal(32, BitConverter.ToInt16(file, 28));
            // The first stored row is the picture's bottom row (y = 1), in B, G, R, A order.
            Assert.Equal(new byte[] { 200, 20, 0, 129 }, new[] { file[0x38], file[0x39], file[0x3a], file[0x3b] });
            // Offset 16 is the second stored row (12 bytes) plus one pixel, which is picture pixel
            // (1, 0), stored as four zero bytes.
            Assert.Equal(new byte[] { 0, 0, 0, 0 }, new[] { file[0x38 + 16], file[0x39 + 16], file[0x3a + 16], file[0x3b + 16] });

            // The loaded document is flattened into one surface so it can be compared with the
            // single layer that was saved.
            Document back = Bmp32().Load(new MemoryStream(file));
            Surface flat = new Surface(back.Size);
            back.Render(new RenderArgs(flat));
            Surface original = ((BitmapLayer)doc.Layers[0]).Surface;
            for (int y = 0; y < 2; y++)
                for (int x = 0; x < 3; x++)
                    Assert.Equal(original[x, y].ToColor(), flat[x, y].ToColor());
        }

        [Fact]
        public void ACutOffFileShowsTheErrorAndOpensAsTheBlankPicture()
        {
            Document doc = new Document(4, 4);
            doc.Layers.Add(new BitmapLayer(Ui.Picture(4, 4, (x, y) => Color.Red)));
            MemoryStream stream = new MemoryStream();
            Bmp32().Save(doc, stream, null, null, null, false);
            // Keeps the header plus 20 of the 24 pixel bytes, i.e. five of the six pixels.
            byte[] cut = new byte[0x38 + 20];
            Array.Copy(stream.ToArray(), cut, cut.Length);

            bool shown = false;
            Ui.OnNextDialog(box => { shown = true; box.Close(); });
            // Load must not throw: the handler queued above closes the error box, and a 500 x 500
            // document comes back instead.
            Document opened = Bmp32().Load(new MemoryStream(cut));

            Assert.True(shown);
            Assert.Equal(new Size(500, 500), opened.Size);
        }
    }
}
