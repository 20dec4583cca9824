/*
 * Exercises the batch processor's Dialog end to end. Each test works in fresh temp folders and
 * writes a two-step ScriptLab script with BinaryFormatter. Where pictures are needed, it also
 * writes three 40 x 10 PNGs, half orange and half blue. The pictures reach the dialog through its
 * private AddImages, with the file-dialog answers queued before the call because that call opens
 * them. Go is the btnOK button, and a run is over when the dialog's state field reads Idle; the
 * output files are then checked pixel by pixel. Other tests cover the /tmp: argument, the pink
 * marking of missing paths and the Paint.NET registry lookup.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;
using System.Windows.Forms;
using jalbevio.effects.scriptlab;
using jalbevio.effects.scriptlab.batchprocessor;
using Xunit;

namespace Tests
{
    public class BatchProcessorTests
    {
        static string Folder()
        {
            // A random name under the temp path, created at once so the dialog's folder check
            // finds an existing directory; nothing here deletes it afterwards.
            string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(folder);
            return folder;
        }

        // Color to Alpha inverted (so only the orange half stays), then Gaussian Blur of radius 4.
        static string Script(string folder)
        {
            ScriptLabScript script = new ScriptLabScript();
            script.Add("Color to Alpha", "Invert", true);
            script.Add("Gaussian Blur", "Radius", 4);
            // The dialog reads this file back; the /tmp: test checks that both steps are still
            // there after loading.
            string path = Path.Combine(folder, "two.sls");
            using (FileStream file = File.Create(path))
                new BinaryFormatter().Serialize(file, script);
            return path;
        }

        static void Type(Dialog dialog, string field, string text)
        {
            // Only the Text of the named private TextBox is set. The tests rely on the dialog
            // rechecking its fields on that change, since they assert the pink colour and the Go
            // button straight after.
            Ui.Field<TextBox>(dialog, field).Text = text;
        }

        /// <summary>Types the text into the file dialog's File name box and clicks Open.</summary>
        static void Type(Form files, string text)
        {
            // The name box is found by layout, not by name: it is the combo box whose Top is
            // within 8 pixels of the Top of the "File name:" label.
            Label label = Ui.Find<Label>(files, l => l.Text == "File name:");
            Ui.Find<ComboBox>(files, c => Math.Abs(c.Top - label.Top) < 8).Text = text;
            Ui.Click(files, "Open");
        }

        // Three orange and blue pictures in the folder.
        static string[] Pictures(string folder)
        {
            string[] pictures = new string[3];
            for (int i = 0; i < 3; i++)
            {
                // Names are p0.png, p1.png and p2.png; the tests expect outputs with the same base
                // names.
                pictures[i] = Path.Combine(folder, "p" + i + ".png");
                using (Bitmap bitmap = new Bitmap(40, 10))
                {
                    for (int x = 0; x < 40; x++)
                        for (int y = 0; y < 10; y++)
                            bitmap.SetPixel(x, y, x < 20 ? Color.FromArgb(230, 150, 90) : Color.FromArgb(50, 80, 200));
                    bitmap.Save(pictures[i]);
                }
            }
            return pictures;
        }

        /// <summary>The dialog with the script and output folder, the pictures added through Add Images.</summary>
        static Dialog WithPictures(string script, string output, string[] pictures)
        {
            Dialog dialog = new Dialog(new[] { script });
            dialog.Show();
            Type(dialog, "txtFolder", output);
            // The folder first, as the dialog starts in the user's Pictures folder, which may not exist.
            Ui.OnNextDialog(files =>
            {
                // The handler for the next dialog is queued only here, after the folder has been
                // typed, so it applies to what appears once Open has moved into that folder.
                Type(files, Path.GetDirectoryName(pictures[0]));
                // Every full path in quotes, separated by spaces, e.g. "...\p0.png" "...\p1.png"
                // "...\p2.png", which picks all three in one go.
                Ui.OnNextDialog(inFolder => Type(inFolder, "\"" + string.Join("\" \"", pictures) + "\""));
            });
            // AddImages is private, so it is called by reflection; both handlers above must be
            // queued before this call, because the file dialog it opens waits for an answer.
            dialog.GetType().GetMethod("AddImages", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(dialog, null);
            return dialog;
        }

        static void WaitUntilIdle(Dialog dialog)
        {
            // Gives up silently after 60 seconds; a stuck run then shows up as failed pixel checks
            // rather than as a timeout.
            DateTime end = DateTime.Now.AddSeconds(60);
            // The state field is compared through ToString, so any value that prints "Idle" ends
            // the wait.
            while (Ui.Field<object>(dialog, "state").ToString() != "Idle" && DateTime.Now < end)
            {
                // Pumps the window's messages so that work posted to the window's thread gets
                // handled while this loop holds that thread.
                Application.DoEvents();
                Thread.Sleep(20);
            }
        }

        static void AssertRendered(string file)
        {
            using (Bitmap result = new Bitmap(file))
            {
                // x = 2 is 18 pixels from the colour edge, beyond the blur radius of 4, so the
                // kept orange stays fully opaque and unchanged.
                Assert.Equal(255, result.GetPixel(2, 5).A);
                Assert.Equal(Color.FromArgb(230, 150, 90).ToArgb(), result.GetPixel(2, 5).ToArgb());
                // The inverted Color to Alpha clears the blue half, and x = 37 is too far from the
                // orange half for the blur to reach.
                Assert.True(result.GetPixel(37, 5).A < 5, "the blue half turns transparent");
                // At x = 20 the radius-4 blur mixes opaque orange with transparent blue, so alpha
                // lands somewhere in between.
                Assert.InRange(result.GetPixel(20, 5).A, 20, 235);
            }
        }

        [Fact]
        public void GoRunsTheScriptOnEveryPictureAndWritesPngCopies()
        {
            string folder = Folder(), output = Folder();
            string[] pictures = Pictures(folder);
            Dialog dialog = WithPictures(Script(folder), output, pictures);
            // One thumbnail per added picture.
            Assert.Equal(3, Ui.Field<FlowLayoutPanel>(dialog, "thumbspanel").Controls.Count);
            Button go = Ui.Field<Button>(dialog, "btnOK");
            Assert.True(go.Enabled);

            go.PerformClick();
            WaitUntilIdle(dialog);
            dialog.Close();

            // Each output keeps its input's file name, written into the separate output folder.
            foreach (string picture in pictures)
                AssertRendered(Path.Combine(output, Path.GetFileName(picture)));
        }

        [Fact]
        public void GoPressedTwiceRendersOffTheWindowsThreadAndKeepsThePicturesInTheOutputFolder()
        {
            string folder = Folder();
            string[] pictures = Pictures(folder);
            // Kept to show that the source picture is left untouched when the output folder is the
            // source folder.
            byte[] original = File.ReadAllBytes(pictures[0]);
            // The output folder is the pictures' own folder here, so the outputs must carry a " -
            // Copy" suffix instead of replacing the sources.
            Dialog dialog = WithPictures(Script(folder), folder, pictures);
            // The rendering thread must leave the window's controls to the window's thread.
            Control.CheckForIllegalCrossThreadCalls = true;
            try
            {
                Ui.Field<Button>(dialog, "btnOK").PerformClick();
                // The second press can come while the first run is still going; the checks below
                // still expect exactly one copy per picture and unchanged sources.
                Ui.Field<Button>(dialog, "btnOK").PerformClick();
                WaitUntilIdle(dialog);
            }
            finally
            {
                // Set back to false rather than to its earlier value, so later tests run without
                // the cross-thread checks.
                Control.CheckForIllegalCrossThreadCalls = false;
            }
            dialog.Close();

            Assert.Equal(original, File.ReadAllBytes(pictures[0]));
            foreach (string picture in pictures)
                AssertRendered(Path.Combine(folder, Path.GetFileNameWithoutExtension(picture) + " - Copy.png"));
        }

        [Fact]
        public void OpenInTheEditorWithoutItsFolderInTheRegistrySaysSo()
        {
            // Remembers the Paint.NET install folder value, if any, so the finally block can put
            // it back; this test needs write access to HKEY_LOCAL_MACHINE.
            object target = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Paint.NET", "TARGETDIR", null);
            using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Paint.NET"))
                key.DeleteValue("TARGETDIR", false);
            Dialog dialog = new Dialog(new string[0]);
            dialog.Show();
            string shown = null;
            // Queued before the handler call because the message box it shows waits for an answer;
            // the text is read from the box's msgbox_text field and the box is then closed.
            Ui.OnNextDialog(box => { shown = Ui.Field<string>(box, "msgbox_text"); box.Close(); });
            try
            {
                // The menu handler is private, so it is called by reflection with a null sender.
                dialog.GetType().GetMethod("openimageinpaintdotnetmenuitem_Click", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                    .Invoke(dialog, new object[] { null, EventArgs.Empty });
            }
            finally
            {
                // Restored only if it existed before; a machine that had no value is left without
                // one.
                if (target != null) Microsoft.Win32.Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Paint.NET", "TARGETDIR", target);
                dialog.Close();
            }
            Assert.Contains("could not be found", shown);
        }

        [Fact]
        public void ATmpArgumentLoadsTheScriptScriptLabPasses()
        {
            string folder = Folder();
            // The "/tmp:" prefix marks a script handed over by ScriptLab; the dialog then shows a
            // placeholder in txtScript instead of the path.
            Dialog dialog = new Dialog(new[] { "/tmp:" + Script(folder) });
            dialog.Show();
            Type(dialog, "txtFolder", folder);
            Assert.Equal("loaded from scriptlab...", Ui.Field<TextBox>(dialog, "txtScript").Text);
            // Both steps written by Script survive the load.
            Assert.Equal(2, Ui.Field<ScriptLabScript>(dialog, "sls").Steps.Count);
            Assert.True(Ui.Field<Button>(dialog, "btnOK").Enabled);
            dialog.Close();
        }

        [Fact]
        public void AMissingScriptOrFolderTurnsItsFieldPinkAndKeepsGoOff()
        {
            string folder = Folder();
            Dialog dialog = new Dialog(new[] { Script(folder) });
            dialog.Show();
            // A folder that does not exist; Go needs both an existing script and an existing
            // folder.
            Type(dialog, "txtFolder", Path.Combine(folder, "missing"));
            Assert.Equal(Color.LightPink, Ui.Field<TextBox>(dialog, "txtFolder").BackColor);
            Assert.False(Ui.Field<Button>(dialog, "btnOK").Enabled);

            Type(dialog, "txtFolder", folder);
            Assert.True(Ui.Field<Button>(dialog, "btnOK").Enabled);
            Type(dialog, "txtScript", Path.Combine(folder, "missing.sls"));
            Assert.Equal(Color.LightPink, Ui.Field<TextBox>(dialog, "txtScript").BackColor);
            Assert.False(Ui.Field<Button>(dialog, "btnOK").Enabled);
            dialog.Close();
        }
    }
}
