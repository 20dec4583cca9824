using System;
using System.Collections;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using PaintDotNet;
using PaintDotNet.Effects;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Tests
{
    /// <summary>Helpers that act as the user and the host would.</summary>
    static class Ui
    {
        /// <summary>
        /// Runs act on the next modal window (a dialog or a message box, or only one whose type is
        /// named) once it has shown for half a second, as a file dialog fills itself after it shows.
        /// </summary>
        public static void OnNextDialog(Action<Form> act, string type = null)
        {
            Timer timer = new Timer();
            timer.Interval = 100;
            int seen = 0;
            timer.Tick += delegate
            {
                foreach (Form f in new ArrayList(Application.OpenForms))
                {
                    if (f.Modal && f.Visible && (type == null || f.GetType().Name == type) && ++seen == 5)
                    {
                        timer.Stop();
                        act(f);
                        return;
                    }
                }
            };
            timer.Start();
        }

        public static void Click(Control parent, string text)
        {
            Find<Button>(parent, b => b.Text == text).PerformClick();
        }

        public static T Find<T>(Control parent, Predicate<T> match) where T : Control
        {
            foreach (Control c in parent.Controls)
            {
                if (c is T && match((T)c)) return (T)c;
                T inner = Find(c, match);
                if (inner != null) return inner;
            }
            return null;
        }

        public static T Field<T>(object owner, string name)
        {
            return (T)owner.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).GetValue(owner);
        }

        public static Surface Picture(int width, int height, Func<int, int, Color> colour)
        {
            Surface s = new Surface(width, height);
            for (int y = 0; y < height; y++)
                for (int x = 0; x < width; x++)
                {
                    Color c = colour(x, y);
                    s[x, y] = ColorBgra.FromBgra(c.B, c.G, c.R, c.A);
                }
            return s;
        }

        /// <summary>Renders the effect over the whole source with the token, as the host does.</summary>
        public static Surface Render(Effect effect, EffectConfigToken token, Surface src)
        {
            Surface dst = new Surface(src.Size);
            RenderArgs dstArgs = new RenderArgs(dst), srcArgs = new RenderArgs(src);
            effect.SetRenderInfo(token, dstArgs, srcArgs);
            effect.Render(token, dstArgs, srcArgs, new[] { src.Bounds }, 0, 1);
            return dst;
        }

        /// <summary>Sets the selection the effect renders within, as the host does.</summary>
        public static void Select(Effect effect, Rectangle selection)
        {
            effect.EnvironmentParameters = new EffectEnvironmentParameters(default(ColorBgra), default(ColorBgra), 2.0f, new PdnRegion(selection), null);
        }

        /// <summary>
        /// Renders once over all and once with the selection; on row y each selected pixel must
        /// come out as over all.
        /// </summary>
        public static void AssertSelectedPixelsKeepTheirPlace(Effect effect, EffectConfigToken token, Surface src, Rectangle selection, int y)
        {
            Surface whole = Render(effect, token, src);
            Select(effect, selection);
            Surface part = Render(effect, token, src);
            for (int x = selection.Left; x < selection.Right; x++) Assert.Equal(whole[x, y], part[x, y]);
        }

        /// <summary>The dialog as the host shows it (loaded), with its token.</summary>
        public static EffectConfigDialog OpenDialog(Effect effect)
        {
            EffectConfigDialog dialog = effect.CreateConfigDialog();
            dialog.Show();
            return dialog;
        }
    }
}
