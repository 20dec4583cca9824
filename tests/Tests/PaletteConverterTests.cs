/*
 * Tests the PaletteConverter through its shared static GlobalData: the loaded palette, the
 * selected index, the loaded file and the unsaved flag. Commands are objects whose Run acts on
 * that state, so most tests first call NewPalette.DoNewPalette, which leaves 96 colours, and then
 * check Contents directly. Dialogs that the commands open are answered by handlers queued before
 * the call. Further tests cover hit testing in the Palette grid, the ColourPicker, MainForm's
 * unsaved-changes prompt, the .txt, .pal and .ase formats, and the update check against a local
 * HTTP server.
 */
using System;
using System.Drawing;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using PaletteConverter;
using PaletteConverter.Controls;
using Xunit;

namespace Tests
{
    public class PaletteConverterTests
    {
        static readonly Color Red = Color.FromArgb(255, 255, 0, 0);

        static string Temp(string extension)
        {
            return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + extension);
        }

        static string MessageOf(Form box)
        {
            return Ui.Field<string>(box, "msgbox_text");
        }

        [Fact]
        public void CutCopyPasteUndoRedoAndResizeEditThePalette()
        {
            NewPalette.DoNewPalette();
            Assert.Equal(96, GlobalData.LoadedPalette.Contents.Count);
            GlobalData.LoadedPalette.Contents[3] = Red;
            GlobalData.SelectedIndex = 3;
            new Copy().Run();
            // Copy writes the selected colour as #AARRGGBB text.
            Assert.Equal("#FFFF0000", Clipboard.GetText());

            GlobalData.UnSaved = false;
            GlobalData.SelectedIndex = 5;
            // Paste parses that text into the selected entry and marks the palette unsaved.
            new Paste().Run();
            Assert.Equal(Red, GlobalData.LoadedPalette.Contents[5]);
            Assert.True(GlobalData.UnSaved);

            new Cut().Run();
            // Cut leaves white in the entry.
            Assert.Equal(Color.White, GlobalData.LoadedPalette.Contents[5]);
            new Undo().Run();
            Assert.Equal(Red, GlobalData.LoadedPalette.Contents[5]);
            new Redo().Run();
            Assert.Equal(Color.White, GlobalData.LoadedPalette.Contents[5]);

            Clipboard.SetText("no colour");
            // Text that is not a colour is ignored, and the entry stays white.
            new Paste().Run();
            Assert.Equal(Color.White, GlobalData.LoadedPalette.Contents[5]);

            // The first NumericUpDown found in the Resize dialog gets 100 and OK is clicked;
            // growing keeps the existing colours, such as the red at index 3.
            Ui.OnNextDialog(d => { Ui.Find<NumericUpDown>(d, n => true).Value = 100; Ui.Click(d, "OK"); });
            new PaletteConverter.Resize().Run();
            Assert.Equal(100, GlobalData.LoadedPalette.Contents.Count);
            Assert.Equal(Red, GlobalData.LoadedPalette.Contents[3]);
            // Cancel discards the 10 typed in, so the palette keeps its 100 entries.
            Ui.OnNextDialog(d => { Ui.Find<NumericUpDown>(d, n => true).Value = 10; Ui.Click(d, "Cancel"); });
            new PaletteConverter.Resize().Run();
            Assert.Equal(100, GlobalData.LoadedPalette.Contents.Count);
        }

        [Fact]
        public void AChangeAfterUndoKeepsTheEarlierStepsForUndo()
        {
            NewPalette.DoNewPalette();
            GlobalData.SelectedIndex = 5;
            Clipboard.SetText("#FFFF0000");
            new Paste().Run();
            Clipboard.SetText("#FF0000FF");
            new Paste().Run();
            new Undo().Run();
            Clipboard.SetText("#FF00FF00");
            new Paste().Run();

            // The history is now white to red, then red to green: the blue paste was undone and
            // the green paste replaced it, but the first paste is still there to undo.
            new Undo().Run();
            Assert.Equal(Red, GlobalData.LoadedPalette.Contents[5]);
            new Undo().Run();
            Assert.Equal(Color.White, GlobalData.LoadedPalette.Contents[5]);
            new Redo().Run();
            new Redo().Run();
            Assert.Equal(Color.FromArgb(255, 0, 255, 0), GlobalData.LoadedPalette.Contents[5]);
            // No step is left to redo, so the entry stays green.
            new Redo().Run();
            Assert.Equal(Color.FromArgb(255, 0, 255, 0), GlobalData.LoadedPalette.Contents[5]);
        }

        [Fact]
        public void APaletteCellClickSelectsItsIndex()
        {
            NewPalette.DoNewPalette();
            Palette palette = new Palette();
            // 24 colours per row gives 96 / 24 = 4 rows of 20-pixel cells, plus 10 pixels in each
            // direction.
            palette.HorizColours = 24;
            Assert.Equal(new Size(10 + 24 * 20, 10 + 4 * 20), palette.Size);
            // The results fit a grid starting at (10, 10): column (x - 10) / 20 and row (y - 10) /
            // 20, so (55, 35) gives column 2, row 1 and index 24 + 2.
            Assert.Equal(0, palette.IndexAt(new Point(10, 10)));
            Assert.Equal(1, palette.IndexAt(new Point(31, 19)));
            Assert.Equal(24 + 2, palette.IndexAt(new Point(55, 35)));
            // Points left of the grid, past its right edge or below its last row all give -1.
            Assert.Equal(-1, palette.IndexAt(new Point(5, 40)));
            Assert.Equal(-1, palette.IndexAt(new Point(10 + 24 * 20, 10)));
            Assert.Equal(-1, palette.IndexAt(new Point(10, 10 + 4 * 20)));

            // OnMouseDown is protected, so it is called by reflection with the same point, (55,
            // 35).
            typeof(Control).GetMethod("OnMouseDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                .Invoke(palette, new object[] { new MouseEventArgs(MouseButtons.Left, 1, 55, 35, 0) });
            Assert.Equal(26, GlobalData.SelectedIndex);
            palette.Dispose();
        }

        [Fact]
        public void ThePickersCursorGivesTheColourBack()
        {
            ColourPicker picker = new ColourPicker();
            int raised = 0;
            picker.SelectedColourChanged += delegate { raised++; };
            Color colour = Color.FromArgb(200, 100, 50);
            picker.SelectedColour = colour;
            // Setting the colour from code raises no change event.
            Assert.Equal(0, raised);
            Point cursor = picker.CursorPos;

            typeof(Control).GetMethod("OnMouseDown", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                .Invoke(picker, new object[] { new MouseEventArgs(MouseButtons.Left, 1, cursor.X, cursor.Y, 0) });
            Assert.Equal(1, raised);
            // Picking back at the cursor gives the colour to within 6 on each channel.
            Assert.InRange(picker.SelectedColour.R, colour.R - 6, colour.R + 6);
            Assert.InRange(picker.SelectedColour.G, colour.G - 6, colour.G + 6);
            Assert.InRange(picker.SelectedColour.B, colour.B - 6, colour.B + 6);
            // The click lands on the cursor, so the cursor does not move.
            Assert.Equal(cursor, picker.CursorPos);
        }

        [Fact]
        public void ClosingWithUnsavedChangesAsksFirst()
        {
            string file = Temp(".txt");
            MainForm form = new MainForm(new string[0]);
            form.Show();
            // The file does not exist yet; only a save creates it.
            GlobalData.LoadedFile = file;
            GlobalData.UnSaved = true;

            // Cancel keeps the form open and saves nothing.
            Ui.OnNextDialog(box => Ui.Click(box, "Cancel"));
            form.Close();
            Assert.True(form.Visible);
            Assert.False(File.Exists(file));

            // Yes saves the 96 colours, one line each in the .txt file, and then closes.
            Ui.OnNextDialog(box => Ui.Click(box, "Yes"));
            form.Close();
            Assert.False(form.Visible);
            Assert.Equal(96, File.ReadAllLines(file).Length);

            MainForm other = new MainForm(new string[0]);
            other.Show();
            GlobalData.LoadedFile = file;
            GlobalData.UnSaved = true;
            // The palette is emptied so that a save would change the file; No must close without
            // writing, leaving the 96 lines.
            GlobalData.LoadedPalette.Contents.Clear();
            Ui.OnNextDialog(box => Ui.Click(box, "No"));
            other.Close();
            Assert.False(other.Visible);
            Assert.Equal(96, File.ReadAllLines(file).Length);
        }

        [Theory]
        [InlineData(".txt")]
        [InlineData(".pal")]
        [InlineData(".ase")]
        public void EachFormatSavesAndOpensTheSameColours(string extension)
        {
            string file = Temp(extension);
            NewPalette.DoNewPalette();
            GlobalData.LoadedPalette.Contents[0] = Red;
            GlobalData.LoadedPalette.Contents[1] = Color.FromArgb(255, 18, 52, 86);
            GlobalData.LoadedFile = file;
            // The format follows the file's extension, and the save clears UnSaved.
            SavePalette.DoSavePalette();
            Assert.False(GlobalData.UnSaved);

            NewPalette.DoNewPalette();
            OpenPalette.DoOpenPalette(file);
            // Reloading gives back 96 entries, both changed colours and the file name.
            Assert.Equal(96, GlobalData.LoadedPalette.Contents.Count);
            Assert.Equal(Red, GlobalData.LoadedPalette.Contents[0]);
            Assert.Equal(Color.FromArgb(255, 18, 52, 86), GlobalData.LoadedPalette.Contents[1]);
            Assert.Equal(file, GlobalData.LoadedFile);
        }

        [Fact]
        public void FilesWrittenByHandOpenAndAnUnknownExtensionIsRefused()
        {
            string pal = Temp(".pal");
            // JASC-PAL text: a header, a version, a count of 2, then one "R G B" line per colour.
            File.WriteAllText(pal, "JASC-PAL\r\n0100\r\n2\r\n255 0 0\r\n1 2 3\r\n");
            OpenPalette.DoOpenPalette(pal);
            Assert.Equal(new[] { Red, Color.FromArgb(1, 2, 3) }, GlobalData.LoadedPalette.Contents.ToArray());

            // ASEF, version 1.0, one block: a colour entry named "A" in RGB (1, 0.5, 0), normal.
            byte[] ase = {
                (byte)'A', (byte)'S', (byte)'E', (byte)'F', 0, 1, 0, 0, 0, 0, 0, 1,
                0, 1, 0, 0, 0, 24, 0, 2, 0, (byte)'A', 0, 0, (byte)'R', (byte)'G', (byte)'B', (byte)' ',
                0x3f, 0x80, 0, 0, 0x3f, 0, 0, 0, 0, 0, 0, 0, 0, 2 };
            string aseFile = Temp(".ase");
            File.WriteAllBytes(aseFile, ase);
            OpenPalette.DoOpenPalette(aseFile);
            // 0.5 of 255 is 127.5, and the test expects 128 for green.
            Assert.Equal(new[] { Color.FromArgb(255, 128, 0) }, GlobalData.LoadedPalette.Contents.ToArray());

            string shown = null;
            Ui.OnNextDialog(box => { shown = MessageOf(box); box.Close(); });
            // A .xyz path that no palette format matches; the palette keeps the single ASE colour.
            OpenPalette.DoOpenPalette(Temp(".xyz"));
            Assert.Contains("extension", shown);
            Assert.Single(GlobalData.LoadedPalette.Contents);
        }

        [Fact]
        public void TheUpdateCheckSaysNewerOrUpToDateOrThatItCannotConnect()
        {
            // Binding to port 0 lets the system pick a free port, which is released again for the
            // HttpListener.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            string version = null;
            HttpListener server = new HttpListener();
            server.Prefixes.Add("http://127.0.0.1:" + port + "/");
            server.Start();
            // Answers every request, whatever its path, with the current value of version plus a
            // newline; version is read at request time, so the test can change it between checks.
            new Thread(() =>
            {
                while (server.IsListening)
                {
                    try
                    {
                        HttpListenerContext context = server.GetContext();
                        byte[] body = Encoding.ASCII.GetBytes(version + "\n");
                        context.Response.OutputStream.Write(body, 0, body.Length);
                        context.Response.Close();
                    }
                    catch (HttpListenerException) { }
                    catch (ObjectDisposedException) { }
                }
            }) { IsBackground = true }.Start();
            // The installed version that the checks compare against.
            GlobalData.Version = "1.0.0.0";
            UpdateCheck.Address = "http://127.0.0.1:" + port + "/version.txt";
            string shown = null;

            version = "1.2.0.0";
            Ui.OnNextDialog(box => { shown = MessageOf(box); box.Close(); });
            new UpdateCheck().Run();
            Assert.Contains("1.2.0.0 is out", shown);

            version = "1.0.0.0";
            Ui.OnNextDialog(box => { shown = MessageOf(box); box.Close(); });
            new UpdateCheck().Run();
            Assert.Contains("up to date", shown);

            // With the server gone the request fails, and that must turn into a message rather
            // than an exception.
            server.Stop();
            server.Close();
            Ui.OnNextDialog(box => { shown = MessageOf(box); box.Close(); });
            new UpdateCheck().Run();
            Assert.Contains("could not connect", shown);
        }
    }
}
