/*
 * Decodes a raw picture in a modal wait box. Decoding starts on a BackgroundWorker from OnShown,
 * so the box is on screen before the work begins. The worker reads the bytes, gets the image with
 * the chosen filter settings, frees the decoder and turns the pixels into a Surface. The
 * completion handler runs on the form's thread, wraps the surface in a BitmapLayer and sets
 * DialogResult. After ShowDialog returns OK the caller reads Layer; on failure Layer stays null.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using PaintDotNet;

namespace RawReader
{
    /// <summary>
    /// Decodes the full-size picture with the chosen settings while it shows that it is working,
    /// then closes with Layer holding the decoded picture.
    /// </summary>
    public class LoadFileDialog : Form
    {
        /// <summary>
        /// The filter settings and raw file bytes are kept for the worker, which reads them on its
        /// own thread.
        /// </summary>
        private readonly dcraw.FilterInfo filterInfo;
        private readonly byte[] data;
        private BackgroundWorker loader = new BackgroundWorker();
        private BitmapLayer layer;

        public LoadFileDialog(string make, string model, dcraw.FilterInfo filterInfo, byte[] data)
        {
            this.filterInfo = filterInfo;
            this.data = data;
            Label label = new Label();
            label.Text = string.Format("Opening the {0} {1} picture ...", make, model);
            label.Location = new Point(12, 12);
            label.Size = new Size(296, 20);
            ProgressBar progress = new ProgressBar();
            progress.Style = ProgressBarStyle.Marquee;
            progress.Location = new Point(12, 38);
            progress.Size = new Size(296, 20);
            Controls.Add(label);
            Controls.Add(progress);
            Text = "RawReader";
            ClientSize = new Size(320, 70);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            // Without a control box the user has no way to close the window; only the completion
            // handler closes it.
            ControlBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;

            loader.DoWork += new DoWorkEventHandler(OnLoaderDoWork);
            loader.RunWorkerCompleted += new RunWorkerCompletedEventHandler(OnLoaderRunWorkerCompleted);
        }

        /// <summary>
        /// The decoded picture, set when the dialog closes.
        /// </summary>
        public BitmapLayer Layer
        {
            get { return layer; }
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            // Starting here rather than in the constructor keeps the result from arriving before
            // the form can show it or close.
            loader.RunWorkerAsync();
        }

        private void OnLoaderDoWork(object sender, DoWorkEventArgs e)
        {
            byte[] image = null;
            dcraw.IdentifyInfo info = new dcraw.IdentifyInfo();
            // The conditions short-circuit: GetImage runs only after ReadImage succeeds, and the
            // size is read only when both succeed.
            if (dcraw.ReadImage(data, false) == dcraw.ReturnResult.Ok
                && dcraw.GetImage(out image, filterInfo) == dcraw.ReturnResult.Ok)
            {
                dcraw.GetIdentifyInfo(ref info);
            }
            // Frees the decoder whether or not decoding succeeded.
            dcraw.FreeImage();
            // A null result tells the completion handler that decoding failed.
            e.Result = image == null ? null : ToSurface(image, info.loadedImageWidth, info.loadedImageHeight);
        }

        /// <summary>
        /// Packed RGB rows, three bytes a pixel, become an opaque surface.
        /// </summary>
        private static Surface ToSurface(byte[] image, int width, int height)
        {
            Surface surface = new Surface(width, height);
            for (int y = 0; y < height; y++)
            {
                for (int x = 0; x < width; x++)
                {
                    // Each pixel takes three bytes, R, G, B. For width 4 and pixel (1, 2), i = (2
                    // * 4 + 1) * 3 = 27, so red is byte 27 and blue byte 29; FromBgra takes blue
                    // first, hence image[i + 2].
                    int i = (y * width + x) * 3;
                    surface[x, y] = ColorBgra.FromBgra(image[i + 2], image[i + 1], image[i], 255);
                }
            }
            return surface;
        }

        private void OnLoaderRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Error is tested first because reading Result after the worker threw would itself
            // throw; the && stops before that.
            if (e.Error == null && e.Result != null)
            {
                layer = new BitmapLayer((Surface)e.Result);
                DialogResult = DialogResult.OK;
            }
            else
            {
                MessageBox.Show(this, "The picture could not be decoded.", "RawReader", MessageBoxButtons.OK, MessageBoxIcon.Error);
                DialogResult = DialogResult.Cancel;
            }
            Close();
        }
    }
}
