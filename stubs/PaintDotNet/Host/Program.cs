// Stand-in for the editor's program, its part and no more:
//   PaintDotNet.exe <picture>                          opens the picture and shows it
//   PaintDotNet.exe <input> <output>                   opens input and saves it as output
//   PaintDotNet.exe <input> <output> "<effect name>"  applies the effect (with its dialog and preview) and saves
// At each start it stores its folder as TARGETDIR under HKEY_LOCAL_MACHINE\SOFTWARE\Paint.NET, as the installer does.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;
using PaintDotNet.Effects;

namespace PaintDotNet
{
    static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            string folder = Path.GetDirectoryName(typeof(Program).Assembly.Location);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Paint.NET"))
                key.SetValue("TARGETDIR", folder);
            Application.EnableVisualStyles();
            if (args.Length == 0)
            {
                Console.WriteLine("usage: PaintDotNet.exe <picture> | <input> <output> [\"<effect name>\"]");
                return 0;
            }

            Document doc;
            using (FileStream input = File.OpenRead(args[0]))
                doc = FileType.ForFile(args[0]).Load(input);
            if (doc == null) return 1;

            if (args.Length == 1)
            {
                Surface picture = Flatten(doc);
                Application.Run(PictureWindow(Path.GetFileName(args[0]), picture));
                return 0;
            }
            if (args.Length > 2)
            {
                Surface result = ApplyEffect(Path.Combine(folder, "Effects"), args[2], Flatten(doc));
                if (result == null) return 1;
                doc = new Document(result.Size);
                doc.Layers.Add(new BitmapLayer(result));
            }
            FileType outType = FileType.ForFile(args[1]);
            using (FileStream output = File.Create(args[1]))
            using (Surface scratch = new Surface(doc.Size))
                outType.Save(doc, output, outType.CreateDefaultSaveConfigToken(), scratch, null, false);
            return 0;
        }

        static Surface Flatten(Document doc)
        {
            Surface surface = new Surface(doc.Size);
            doc.Render(new RenderArgs(surface), true);
            return surface;
        }

        static Form PictureWindow(string title, Surface picture)
        {
            Form window = new Form();
            window.Text = title;
            window.ClientSize = new Size(Math.Min(1000, Math.Max(200, picture.Width)), Math.Min(800, Math.Max(150, picture.Height)));
            PictureBox box = new PictureBox();
            box.Dock = DockStyle.Fill;
            box.SizeMode = PictureBoxSizeMode.Zoom;
            box.Image = picture.CreateAliasedBitmap();
            window.Controls.Add(box);
            return window;
        }

        /// <summary>
        /// Renders the effect over the whole picture. A configurable effect shows its dialog over
        /// the picture, which is rendered again whenever the dialog changes its token; OK gives
        /// that last render, Cancel null.
        /// </summary>
        static Surface ApplyEffect(string effectsFolder, string name, Surface src)
        {
            Dictionary<string, Type> effects = Effect.FindEffects(effectsFolder);
            if (!effects.ContainsKey(name))
            {
                Console.Error.WriteLine("No effect named " + name + "; there are: " + string.Join(", ", effects.Keys));
                return null;
            }
            Effect effect = (Effect)Activator.CreateInstance(effects[name]);
            effect.EnvironmentParameters = new EffectEnvironmentParameters(
                ColorBgra.FromBgra(0, 0, 0, 255), ColorBgra.FromBgra(255, 255, 255, 255), 2.0f, new PdnRegion(src.Bounds), src);
            Surface dst = new Surface(src.Size);
            EffectConfigDialog dialog = (effect.EffectFlags & EffectFlags.Configurable) != 0 ? effect.CreateConfigDialog() : null;
            if (dialog == null)
            {
                Render(effect, effect is PropertyBasedEffect
                    ? new PropertyBasedEffectConfigToken(((PropertyBasedEffect)effect).CreatePropertyCollection())
                    : null, dst, src);
                return dst;
            }
            Render(effect, dialog.EffectToken, dst, src);
            Form preview = PictureWindow(name, dst);
            dialog.EffectTokenChanged += delegate
            {
                Render(effect, dialog.EffectToken, dst, src);
                ((PictureBox)preview.Controls[0]).Image = dst.CreateAliasedBitmap();
            };
            preview.Show();
            dialog.StartPosition = FormStartPosition.CenterScreen;
            DialogResult result = dialog.ShowDialog(preview);
            preview.Close();
            return result == DialogResult.OK ? dst : null;
        }

        static void Render(Effect effect, EffectConfigToken token, Surface dst, Surface src)
        {
            RenderArgs dstArgs = new RenderArgs(dst), srcArgs = new RenderArgs(src);
            effect.SetRenderInfo(token, dstArgs, srcArgs);
            // The whole picture goes to a single Render call, as one rectangle, on this thread.
            // The editor itself splits the selection into many rectangles and renders them over
            // several calls spread across threads.
            effect.Render(token, dstArgs, srcArgs, new Rectangle[] { src.Bounds }, 0, 1);
        }
    }
}
