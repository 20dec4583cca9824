/*
 * These tests open a generated raw file through the first file type that RawFileTypes offers, and
 * act as the user on the modal dialog that Load shows. Load blocks until that dialog closes, so
 * each test first schedules its actions with Ui.OnNextDialog or WhenPreviewShows, whose Windows
 * Forms timers tick inside the dialog's message loop. Values read inside the dialog are kept in
 * locals and asserted only after Load returns. Each dialog action ends with a click on Open or
 * Cancel, which lets Load return.
 */
using System;
using System.IO;
using System.Windows.Forms;
using PaintDotNet;
using RawReader;
using Xunit;

namespace Tests
{
    public class RawReaderTests
    {
        static FileType Raw()
        {
            return new RawFileTypes().GetFileTypeInstances()[0];
        }

        static string Shot()
        {
            // A random name in the temp folder keeps the files of separate tests apart.
            string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".dng");
            Dng.Write(path);
            return path;
        }

        /// <summary>Acts on the preview dialog once its preview has been processed.</summary>
        static void WhenPreviewShows(Action<RawFileDialog> act)
        {
            Ui.OnNextDialog(form =>
            {
                // Polls every 100 ms because the preview is filled in after the dialog shows;
                // until then its image is null and each tick returns without acting.
                Timer wait = new Timer();
                wait.Interval = 100;
                wait.Tick += delegate
                {
                    if (Ui.Field<PictureBox>(form, "previewImage").Image == null) return;
                    wait.Stop();
                    // The timer is stopped before act runs, so act runs once.
                    act((RawFileDialog)form);
                };
                wait.Start();
            });
        }

        static Document Open(string path)
        {
            // The stream stays open until Load returns, which happens only after the dialog
            // closes.
            using (FileStream stream = File.OpenRead(path))
                return Raw().Load(stream);
        }

        [Fact]
        public void ThePreviewShowsTheCamerasDataAndOpenDecodesTheWholePicture()
        {
            string title = null, iso = null;
            System.Drawing.Color previewLeft = System.Drawing.Color.Empty;
            dcraw.FilterInfo brighter = new dcraw.FilterInfo(), darker = new dcraw.FilterInfo();
            WhenPreviewShows(dialog =>
            {
                title = dialog.Text;
                iso = Ui.Field<Label>(dialog, "isoLabel").Text;
                // Pixel (2, 8) lies near the left edge of the preview, where the shot is red.
                previewLeft = ((System.Drawing.Bitmap)Ui.Field<PictureBox>(dialog, "previewImage").Image).GetPixel(2, 8);
                // The slider values map to the filter settings asserted below: brightness 50 gives
                // 6 and -4 gives 0.2, and blacks -100 gives 27 and 0 gives 127.
                Ui.Field<ValuePanel>(dialog, "brightnessValue").Value = 50;
                Ui.Field<ValuePanel>(dialog, "blacksValue").Value = -100;
                brighter = dialog.FilterInfo;
                Ui.Field<ValuePanel>(dialog, "brightnessValue").Value = -4;
                Ui.Field<ValuePanel>(dialog, "blacksValue").Value = 0;
                darker = dialog.FilterInfo;
                Ui.Click(dialog, "Open");
            });
            // Load blocks here until the scheduled click on Open closes the dialog.
            Document doc = Open(Shot());

            Assert.Contains("Testmaker CFA 32", title);
            Assert.Equal("ISO: 200", iso);
            Assert.True(previewLeft.R > previewLeft.B + 50, "the preview's left half is red");
            Assert.Equal(6f, brighter.brightness);
            Assert.Equal(27, brighter.black);
            Assert.Equal(0.2f, darker.brightness);
            Assert.Equal(127, darker.black);
            Assert.Equal(new System.Drawing.Size(Dng.Width, Dng.Height), doc.Size);
            Surface picture = ((BitmapLayer)doc.Layers[0]).Surface;
            // The two pixels are four in from each edge on the middle row, away from where the red
            // and blue halves meet.
            ColorBgra left = picture[4, Dng.Height / 2], right = picture[Dng.Width - 5, Dng.Height / 2];
            Assert.True(left.R > left.B + 50, "the left half is red");
            Assert.True(right.B > right.R + 50, "the right half is blue");
        }

        /// <summary>As the user lets go of the slider: the preview is processed again.</summary>
        static void LetGo(RawFileDialog dialog, string slider)
        {
            // OnValueSet is not public, so reflection is the only way to call it here.
            typeof(ValuePanel).GetMethod("OnValueSet", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                .Invoke(Ui.Field<ValuePanel>(dialog, slider), null);
        }

        [Fact]
        public void EachNewPreviewFreesTheLastAndOpenWhileItIsProcessedStillOpens()
        {
            System.Drawing.Image first = null;
            bool firstFreed = false;
            WhenPreviewShows(dialog =>
            {
                PictureBox preview = Ui.Field<PictureBox>(dialog, "previewImage");
                first = preview.Image;
                Ui.Field<ValuePanel>(dialog, "brightnessValue").Value = 20;
                LetGo(dialog, "brightnessValue");
                // A shorter 50 ms poll waits until a new image replaces the first one in the
                // preview.
                Timer wait = new Timer();
                wait.Interval = 50;
                wait.Tick += delegate
                {
                    if (preview.Image == first) return;
                    wait.Stop();
                    // Reading Width of a disposed System.Drawing.Image throws ArgumentException,
                    // which also counts as freed.
                    try { firstFreed = first.Width == 0; }
                    catch (ArgumentException) { firstFreed = true; }
                    // The second change is let go and Open is clicked in the same tick, so Open is
                    // pressed while that preview is still being processed.
                    Ui.Field<ValuePanel>(dialog, "blacksValue").Value = 10;
                    LetGo(dialog, "blacksValue");
                    Ui.Click(dialog, "Open");
                };
                wait.Start();
            });
            Document doc = Open(Shot());
            Assert.True(firstFreed, "the first preview is freed once the next shows");
            Assert.NotNull(doc);
            Assert.Equal(new System.Drawing.Size(Dng.Width, Dng.Height), doc.Size);
        }

        [Fact]
        public void CancelOpensNothing()
        {
            WhenPreviewShows(dialog => Ui.Click(dialog, "Cancel"));
            Assert.Null(Open(Shot()));
        }

        [Fact]
        public void AFileThatIsNoRawPictureOrIsCutOffSaysSo()
        {
            string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".dng");
            // Plain text with a .dng ending, so Load gets a file that holds no raw picture.
            File.WriteAllText(path, "no picture here");
            string title = null, shown = null;
            Ui.OnNextDialog(dialog =>
            {
                title = dialog.Text;
                // Registered before Open is clicked, so its timer is already polling when the
                // error box shows; it reads the box's msgbox_text field and closes the box so Load
                // can return.
                Ui.OnNextDialog(box => { shown = Ui.Field<string>(box, "msgbox_text"); box.Close(); });
                Ui.Click(dialog, "Open");
            });
            Assert.Null(Open(path));
            Assert.Contains("Cannot load image", title);
            Assert.Equal("Cannot get information from stream.", shown);

            // A shot cut off after its header: the camera's data shows, the picture cannot be decoded.
            byte[] shot = File.ReadAllBytes(Shot());
            // Keeps the first 60 % of the bytes: a 1000-byte shot becomes 600 bytes, enough for
            // the header but short of the whole picture.
            using (FileStream cut = File.Create(path))
                cut.Write(shot, 0, shot.Length * 6 / 10);
            shown = null;
            Ui.OnNextDialog(dialog =>
            {
                // The type name limits it to a form of type MessageBoxForm and keeps it from
                // acting on any other modal form.
                Ui.OnNextDialog(box => { shown = Ui.Field<string>(box, "msgbox_text"); box.Close(); }, "MessageBoxForm");
                Ui.Click(dialog, "Open");
            });
            Assert.Null(Open(path));
            Assert.Equal("The picture could not be decoded.", shown);
        }
    }
}
