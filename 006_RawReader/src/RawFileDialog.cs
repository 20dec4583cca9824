/*
 * Shows a preview dialog for a raw camera file. The constructor reads the whole stream into
 * memory, fills the status labels from dcraw's identify data and starts a loader worker that
 * decodes the image. When loading finishes, an updater worker renders an RGB buffer with the
 * current filter settings, and the UI thread copies it into a 24-bit bitmap for the preview.
 * Slider and radio changes edit the shared filterInfo; a render asked for while a worker is busy
 * is remembered in needUpdate and run after the current one. Closing waits until both workers are
 * idle, and the decoder's image is freed only once the form has closed.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace RawReader
{
    public class RawFileDialog : System.Windows.Forms.Form
    {
        #region Controls
        private System.ComponentModel.IContainer components;
        private PictureBox previewImage;
        private Panel controlPanel;
        private Panel buttonPanel;
        private Button openButton;
        private Button cancelButton;
        private Panel separatorPanel;
        private Label isoLabel;
        private Label apertureLabel;
        private Label shutterLabel;
        private Label focalLengthLabel;
        private Label depthLabel;
        private Label sizeLabel;
        private Panel whiteBalancePanel;
        private Label whiteBalanceLabel;
        private Panel basicsPanel;
        private Label basicsLabel;
        private ValuePanel blacksValue;
        private ValuePanel brightnessValue;
        private Label labelProcess;
        private Panel whiteBalanceSelector;
        private RadioButton autoRadioButton;
        private RadioButton cameraRadioButton;
        private RadioButton shotRadioButton;
        private Label dcrawLabel;
        #endregion

        // loaded image values
        private BackgroundWorker loader = new BackgroundWorker();
        private BackgroundWorker updater = new BackgroundWorker();
        /// <summary>
        /// Must be a value type, since its fields are assigned without construction, so
        /// RunWorkerAsync receives a boxed copy: edits made during a render don't affect that
        /// render and are picked up by the next one.
        /// </summary>
        private dcraw.FilterInfo filterInfo;
        /// <summary>
        /// The complete file bytes, given to the loader and exposed unchanged through Data.
        /// </summary>
        private byte[] data;
        /// <summary>
        /// Set by OnValueSet when a worker is busy; OnUpdaterRunWorkerCompleted clears it and
        /// starts one more render.
        /// </summary>
        private bool needUpdate;
        /// <summary>
        /// Set on the first close attempt; from then on both completion handlers close the form
        /// instead of continuing their normal work.
        /// </summary>
        private bool needClose;
        /// <summary>
        /// The DialogResult captured when a close had to be deferred, so the later Close reports
        /// the button the user actually pressed.
        /// </summary>
        private DialogResult closeResult;

        /// <summary>
        /// Leaves data null and starts no worker, so only the stream constructor produces a working
        /// dialog.
        /// </summary>
        public RawFileDialog()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
        }

        public RawFileDialog(Stream stream)
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            // set defaults
            filterInfo.waveletThreshold = 0;
            filterInfo.brightness = 1.0f;
            // Matches blacksValue at 0, because OnBlacksValueChanged maps 0 to 0 + 127; likewise
            // brightness 1.0 matches brightnessValue at 0, since 1 / (1 - 0) = 1.
            filterInfo.black = 127;
            filterInfo.chromAbberRed = 1.0f;
            filterInfo.chromAbberBlue = 1.0f;
            filterInfo.colorSpace = dcraw.ColorSpace.sRGB;
            // Because this already equals Camera, checking cameraRadioButton below raises
            // CheckedChanged but OnWhiteBalanceSelectedIndexChanged returns early and asks for no
            // render.
            filterInfo.whiteBalance = dcraw.WhiteBalance.Camera;
            filterInfo.quality = dcraw.Quality.Adaptive;

            // read all data from the stream; a read may return fewer bytes than asked.
            data = new byte[stream.Length];
            // Stops when the buffer is full or when Read returns 0 at an early end of stream; any
            // unread tail stays zero. stream.Length requires a stream whose length is known.
            for (int read = 0, n = 1; read < data.Length && n > 0; read += n)
                n = stream.Read(data, read, data.Length - read);

            // setup the background workers
            loader.DoWork += new DoWorkEventHandler(OnLoaderDoWork);
            // If the form has no handle or is already disposed, the completion is dropped, so
            // neither the close replay nor the preview render follows.
            loader.RunWorkerCompleted += new RunWorkerCompletedEventHandler(
                delegate(object sender, RunWorkerCompletedEventArgs e)
                {
                    // additional plumbing because calling control members from a background thread is risky
                    if (this.IsHandleCreated && !this.IsDisposed)
                        this.Invoke(new RunWorkerCompletedEventHandler(OnLoaderRunWorkerCompleted), new object[] { sender, e });
                });

            updater.DoWork += new DoWorkEventHandler(OnUpdaterDoWork);
            updater.RunWorkerCompleted += new RunWorkerCompletedEventHandler(
                delegate(object sender, RunWorkerCompletedEventArgs e)
                {
                    // additional plumbing because calling control members from a background thread is risky
                    if (this.IsHandleCreated && !this.IsDisposed)
                        this.Invoke(new RunWorkerCompletedEventHandler(OnUpdaterRunWorkerCompleted), new object[] { sender, e });
                });

            loader.WorkerSupportsCancellation = true;
            updater.WorkerSupportsCancellation = true;

            // figure out exif properties
            dcraw.IdentifyInfo identifyInfo = new dcraw.IdentifyInfo();
            // Only a successful identify fills the labels and starts the loader; on failure no
            // worker ever runs and the preview stays empty.
            if (dcraw.ReadIdentifyInfo(data, ref identifyInfo) == dcraw.ReturnResult.Ok)
            {
                // set window title, status values
                Text = string.Format(Text, identifyInfo.cameraMake, identifyInfo.cameraModel);
                isoLabel.Text = string.Format(isoLabel.Text, identifyInfo.isoSpeed);
                // Short exposures are shown as a fraction: shutter 0.004 gives "1/250", while 2.0
                // prints as "2".
                shutterLabel.Text = string.Format(shutterLabel.Text,
                    identifyInfo.shutter < 1.0f ? string.Format("1/{0:F0}", 1.0f / identifyInfo.shutter) : identifyInfo.shutter.ToString());
                apertureLabel.Text = string.Format(apertureLabel.Text, identifyInfo.aperture);
                focalLengthLabel.Text = string.Format(focalLengthLabel.Text, identifyInfo.focalLength);
                sizeLabel.Text = string.Format(sizeLabel.Text, identifyInfo.imageWidth, identifyInfo.imageHeight);
                depthLabel.Text = string.Format(depthLabel.Text, identifyInfo.bytesPerSample);

                // select default radio button
                cameraRadioButton.Checked = true;

                // load raw image
                loader.RunWorkerAsync(data);

                // show the loading indicator
                labelProcess.Text = "Loading ...";
                labelProcess.Visible = true;
            }
            else // something went wrong
            {
                // Fills the title's two placeholders, giving "RawReader - Cannot load image ".
                Text = string.Format(Text, "Cannot load image", string.Empty);
            }
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Besides layout, this wires all three radio buttons to one handler, and wires each
        /// ValuePanel's ValueChanged to its own mapper and its ValueSet to OnValueSet.
        /// </summary>
        private void InitializeComponent()
        {
            this.previewImage = new System.Windows.Forms.PictureBox();
            this.controlPanel = new System.Windows.Forms.Panel();
            this.whiteBalancePanel = new System.Windows.Forms.Panel();
            this.whiteBalanceSelector = new System.Windows.Forms.Panel();
            this.autoRadioButton = new System.Windows.Forms.RadioButton();
            this.shotRadioButton = new System.Windows.Forms.RadioButton();
            this.cameraRadioButton = new System.Windows.Forms.RadioButton();
            this.whiteBalanceLabel = new System.Windows.Forms.Label();
            this.basicsPanel = new System.Windows.Forms.Panel();
            this.basicsLabel = new System.Windows.Forms.Label();
            this.buttonPanel = new System.Windows.Forms.Panel();
            this.depthLabel = new System.Windows.Forms.Label();
            this.sizeLabel = new System.Windows.Forms.Label();
            this.openButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.isoLabel = new System.Windows.Forms.Label();
            this.shutterLabel = new System.Windows.Forms.Label();
            this.focalLengthLabel = new System.Windows.Forms.Label();
            this.apertureLabel = new System.Windows.Forms.Label();
            this.separatorPanel = new System.Windows.Forms.Panel();
            this.labelProcess = new System.Windows.Forms.Label();
            this.blacksValue = new RawReader.ValuePanel();
            this.brightnessValue = new RawReader.ValuePanel();
            this.dcrawLabel = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.previewImage)).BeginInit();
            this.controlPanel.SuspendLayout();
            this.whiteBalancePanel.SuspendLayout();
            this.whiteBalanceSelector.SuspendLayout();
            this.basicsPanel.SuspendLayout();
            this.buttonPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // previewImage
            // 
            this.previewImage.BackColor = System.Drawing.SystemColors.ControlDark;
            this.previewImage.Dock = System.Windows.Forms.DockStyle.Fill;
            this.previewImage.Location = new System.Drawing.Point(0, 0);
            this.previewImage.Name = "previewImage";
            this.previewImage.Size = new System.Drawing.Size(571, 432);
            this.previewImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.previewImage.TabIndex = 0;
            this.previewImage.TabStop = false;
            // 
            // controlPanel
            // 
            this.controlPanel.Controls.Add(this.whiteBalancePanel);
            this.controlPanel.Controls.Add(this.basicsPanel);
            this.controlPanel.Dock = System.Windows.Forms.DockStyle.Right;
            this.controlPanel.Location = new System.Drawing.Point(571, 0);
            this.controlPanel.Name = "controlPanel";
            this.controlPanel.Size = new System.Drawing.Size(213, 432);
            this.controlPanel.TabIndex = 1;
            // 
            // whiteBalancePanel
            // 
            this.whiteBalancePanel.AutoSize = true;
            this.whiteBalancePanel.Controls.Add(this.whiteBalanceSelector);
            this.whiteBalancePanel.Controls.Add(this.whiteBalanceLabel);
            this.whiteBalancePanel.Dock = System.Windows.Forms.DockStyle.Top;
            this.whiteBalancePanel.Location = new System.Drawing.Point(0, 123);
            this.whiteBalancePanel.Name = "whiteBalancePanel";
            this.whiteBalancePanel.Size = new System.Drawing.Size(213, 68);
            this.whiteBalancePanel.TabIndex = 0;
            // 
            // whiteBalanceSelector
            // 
            this.whiteBalanceSelector.AutoSize = true;
            this.whiteBalanceSelector.Controls.Add(this.autoRadioButton);
            this.whiteBalanceSelector.Controls.Add(this.shotRadioButton);
            this.whiteBalanceSelector.Controls.Add(this.cameraRadioButton);
            this.whiteBalanceSelector.Dock = System.Windows.Forms.DockStyle.Top;
            this.whiteBalanceSelector.Location = new System.Drawing.Point(0, 13);
            this.whiteBalanceSelector.Name = "whiteBalanceSelector";
            this.whiteBalanceSelector.Padding = new System.Windows.Forms.Padding(10, 0, 0, 4);
            this.whiteBalanceSelector.Size = new System.Drawing.Size(213, 55);
            this.whiteBalanceSelector.TabIndex = 1;
            // 
            // autoRadioButton
            // 
            this.autoRadioButton.AutoSize = true;
            this.autoRadioButton.Dock = System.Windows.Forms.DockStyle.Top;
            this.autoRadioButton.Location = new System.Drawing.Point(10, 34);
            this.autoRadioButton.Name = "autoRadioButton";
            this.autoRadioButton.Size = new System.Drawing.Size(203, 17);
            this.autoRadioButton.TabIndex = 2;
            this.autoRadioButton.TabStop = true;
            this.autoRadioButton.Text = "Auto";
            this.autoRadioButton.UseVisualStyleBackColor = true;
            this.autoRadioButton.CheckedChanged += new System.EventHandler(this.OnWhiteBalanceSelectedIndexChanged);
            // 
            // shotRadioButton
            // 
            this.shotRadioButton.AutoSize = true;
            this.shotRadioButton.Dock = System.Windows.Forms.DockStyle.Top;
            this.shotRadioButton.Location = new System.Drawing.Point(10, 17);
            this.shotRadioButton.Name = "shotRadioButton";
            this.shotRadioButton.Size = new System.Drawing.Size(203, 17);
            this.shotRadioButton.TabIndex = 0;
            this.shotRadioButton.TabStop = true;
            this.shotRadioButton.Text = "From Shot";
            this.shotRadioButton.UseVisualStyleBackColor = true;
            this.shotRadioButton.CheckedChanged += new System.EventHandler(this.OnWhiteBalanceSelectedIndexChanged);
            // 
            // cameraRadioButton
            // 
            this.cameraRadioButton.AutoSize = true;
            this.cameraRadioButton.Dock = System.Windows.Forms.DockStyle.Top;
            this.cameraRadioButton.Location = new System.Drawing.Point(10, 0);
            this.cameraRadioButton.Name = "cameraRadioButton";
            this.cameraRadioButton.Size = new System.Drawing.Size(203, 17);
            this.cameraRadioButton.TabIndex = 1;
            this.cameraRadioButton.TabStop = true;
            this.cameraRadioButton.Text = "From Camera";
            this.cameraRadioButton.UseVisualStyleBackColor = true;
            this.cameraRadioButton.CheckedChanged += new System.EventHandler(this.OnWhiteBalanceSelectedIndexChanged);
            // 
            // whiteBalanceLabel
            // 
            this.whiteBalanceLabel.BackColor = System.Drawing.SystemColors.Highlight;
            this.whiteBalanceLabel.Dock = System.Windows.Forms.DockStyle.Top;
            this.whiteBalanceLabel.ForeColor = System.Drawing.SystemColors.HighlightText;
            this.whiteBalanceLabel.Location = new System.Drawing.Point(0, 0);
            this.whiteBalanceLabel.Name = "whiteBalanceLabel";
            this.whiteBalanceLabel.Size = new System.Drawing.Size(213, 13);
            this.whiteBalanceLabel.TabIndex = 0;
            this.whiteBalanceLabel.Text = "White Balance";
            this.whiteBalanceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // basicsPanel
            // 
            this.basicsPanel.AutoSize = true;
            this.basicsPanel.Controls.Add(this.blacksValue);
            this.basicsPanel.Controls.Add(this.brightnessValue);
            this.basicsPanel.Controls.Add(this.basicsLabel);
            this.basicsPanel.Dock = System.Windows.Forms.DockStyle.Top;
            this.basicsPanel.Location = new System.Drawing.Point(0, 0);
            this.basicsPanel.Name = "basicsPanel";
            this.basicsPanel.Size = new System.Drawing.Size(213, 123);
            this.basicsPanel.TabIndex = 1;
            // 
            // basicsLabel
            // 
            this.basicsLabel.BackColor = System.Drawing.SystemColors.Highlight;
            this.basicsLabel.Dock = System.Windows.Forms.DockStyle.Top;
            this.basicsLabel.ForeColor = System.Drawing.SystemColors.HighlightText;
            this.basicsLabel.Location = new System.Drawing.Point(0, 0);
            this.basicsLabel.Name = "basicsLabel";
            this.basicsLabel.Size = new System.Drawing.Size(213, 13);
            this.basicsLabel.TabIndex = 0;
            this.basicsLabel.Text = "Basics";
            this.basicsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // buttonPanel
            // 
            this.buttonPanel.Controls.Add(this.dcrawLabel);
            this.buttonPanel.Controls.Add(this.depthLabel);
            this.buttonPanel.Controls.Add(this.sizeLabel);
            this.buttonPanel.Controls.Add(this.openButton);
            this.buttonPanel.Controls.Add(this.cancelButton);
            this.buttonPanel.Controls.Add(this.isoLabel);
            this.buttonPanel.Controls.Add(this.shutterLabel);
            this.buttonPanel.Controls.Add(this.focalLengthLabel);
            this.buttonPanel.Controls.Add(this.apertureLabel);
            this.buttonPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.buttonPanel.Location = new System.Drawing.Point(0, 433);
            this.buttonPanel.Name = "buttonPanel";
            this.buttonPanel.Size = new System.Drawing.Size(784, 31);
            this.buttonPanel.TabIndex = 2;
            // 
            // depthLabel
            // 
            this.depthLabel.AutoSize = true;
            this.depthLabel.Location = new System.Drawing.Point(292, 16);
            this.depthLabel.Name = "depthLabel";
            this.depthLabel.Size = new System.Drawing.Size(76, 13);
            this.depthLabel.TabIndex = 11;
            this.depthLabel.Text = "Depth: {0} bps";
            this.depthLabel.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // sizeLabel
            // 
            this.sizeLabel.AutoSize = true;
            this.sizeLabel.Location = new System.Drawing.Point(292, 1);
            this.sizeLabel.Name = "sizeLabel";
            this.sizeLabel.Size = new System.Drawing.Size(86, 13);
            this.sizeLabel.TabIndex = 10;
            this.sizeLabel.Text = "Size: {0} x {1} px";
            this.sizeLabel.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // openButton
            // 
            this.openButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.openButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.openButton.Location = new System.Drawing.Point(616, 5);
            this.openButton.Name = "openButton";
            this.openButton.Size = new System.Drawing.Size(75, 23);
            this.openButton.TabIndex = 0;
            this.openButton.Text = "Open";
            this.openButton.UseVisualStyleBackColor = true;
            // 
            // cancelButton
            // 
            this.cancelButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Location = new System.Drawing.Point(697, 5);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.TabIndex = 1;
            this.cancelButton.Text = "Cancel";
            this.cancelButton.UseVisualStyleBackColor = true;
            // 
            // isoLabel
            // 
            this.isoLabel.AutoSize = true;
            this.isoLabel.Location = new System.Drawing.Point(12, 1);
            this.isoLabel.Name = "isoLabel";
            this.isoLabel.Size = new System.Drawing.Size(45, 13);
            this.isoLabel.TabIndex = 0;
            this.isoLabel.Text = "ISO: {0}";
            this.isoLabel.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // shutterLabel
            // 
            this.shutterLabel.AutoSize = true;
            this.shutterLabel.Location = new System.Drawing.Point(12, 16);
            this.shutterLabel.Name = "shutterLabel";
            this.shutterLabel.Size = new System.Drawing.Size(69, 13);
            this.shutterLabel.TabIndex = 1;
            this.shutterLabel.Text = "Shutter: {0} s";
            this.shutterLabel.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // focalLengthLabel
            // 
            this.focalLengthLabel.AutoSize = true;
            this.focalLengthLabel.Location = new System.Drawing.Point(152, 16);
            this.focalLengthLabel.Name = "focalLengthLabel";
            this.focalLengthLabel.Size = new System.Drawing.Size(125, 13);
            this.focalLengthLabel.TabIndex = 3;
            this.focalLengthLabel.Text = "Focal Length: {0:N2} mm";
            this.focalLengthLabel.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // apertureLabel
            // 
            this.apertureLabel.AutoSize = true;
            this.apertureLabel.Location = new System.Drawing.Point(152, 1);
            this.apertureLabel.Name = "apertureLabel";
            this.apertureLabel.Size = new System.Drawing.Size(92, 13);
            this.apertureLabel.TabIndex = 2;
            this.apertureLabel.Text = "Aperture: f/{0:N1}";
            this.apertureLabel.TextAlign = System.Drawing.ContentAlignment.TopRight;
            // 
            // separatorPanel
            // 
            this.separatorPanel.BackColor = System.Drawing.SystemColors.ControlDarkDark;
            this.separatorPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.separatorPanel.Location = new System.Drawing.Point(0, 432);
            this.separatorPanel.Name = "separatorPanel";
            this.separatorPanel.Size = new System.Drawing.Size(784, 1);
            this.separatorPanel.TabIndex = 2;
            // 
            // labelProcess
            // 
            this.labelProcess.AutoSize = true;
            this.labelProcess.BackColor = System.Drawing.SystemColors.Highlight;
            this.labelProcess.ForeColor = System.Drawing.SystemColors.HighlightText;
            this.labelProcess.Location = new System.Drawing.Point(0, 0);
            this.labelProcess.Name = "labelProcess";
            this.labelProcess.Size = new System.Drawing.Size(57, 13);
            this.labelProcess.TabIndex = 3;
            this.labelProcess.Text = "Loading ...";
            // 
            // blacksValue
            // 
            this.blacksValue.AutoSize = true;
            this.blacksValue.Dock = System.Windows.Forms.DockStyle.Top;
            this.blacksValue.Location = new System.Drawing.Point(0, 68);
            this.blacksValue.Maximum = 100;
            this.blacksValue.Minimum = -100;
            this.blacksValue.Name = "blacksValue";
            this.blacksValue.Size = new System.Drawing.Size(213, 55);
            this.blacksValue.TabIndex = 2;
            this.blacksValue.Value = 0;
            this.blacksValue.ValueName = "Blacks:";
            this.blacksValue.ValueSet += new System.EventHandler(this.OnValueSet);
            this.blacksValue.ValueChanged += new System.EventHandler(this.OnBlacksValueChanged);
            // 
            // brightnessValue
            // 
            this.brightnessValue.AutoSize = true;
            this.brightnessValue.Dock = System.Windows.Forms.DockStyle.Top;
            this.brightnessValue.Location = new System.Drawing.Point(0, 13);
            this.brightnessValue.Maximum = 250;
            this.brightnessValue.Minimum = -250;
            this.brightnessValue.Name = "brightnessValue";
            this.brightnessValue.Size = new System.Drawing.Size(213, 55);
            this.brightnessValue.TabIndex = 1;
            this.brightnessValue.Value = 0;
            this.brightnessValue.ValueName = "Brightness:";
            this.brightnessValue.ValueSet += new System.EventHandler(this.OnValueSet);
            this.brightnessValue.ValueChanged += new System.EventHandler(this.OnBrightnessValueChanged);
            // 
            // dcrawLabel
            // 
            this.dcrawLabel.AutoSize = true;
            this.dcrawLabel.Cursor = System.Windows.Forms.Cursors.Hand;
            this.dcrawLabel.ForeColor = System.Drawing.Color.Blue;
            this.dcrawLabel.Location = new System.Drawing.Point(453, 10);
            this.dcrawLabel.Name = "dcrawLabel";
            this.dcrawLabel.Size = new System.Drawing.Size(157, 13);
            this.dcrawLabel.TabIndex = 12;
            this.dcrawLabel.Text = "Based on dcraw by Dave Coffin";
            this.dcrawLabel.Click += new System.EventHandler(this.OnDcrawLabelClick);
            // 
            // RawFileDialog
            // 
            this.AcceptButton = this.openButton;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cancelButton;
            this.ClientSize = new System.Drawing.Size(784, 464);
            this.ControlBox = false;
            this.Controls.Add(this.labelProcess);
            this.Controls.Add(this.previewImage);
            this.Controls.Add(this.controlPanel);
            this.Controls.Add(this.separatorPanel);
            this.Controls.Add(this.buttonPanel);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(800, 500);
            this.Name = "RawFileDialog";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "RawReader - {0} {1}";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.OnFormClosed);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.OnFormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.previewImage)).EndInit();
            this.controlPanel.ResumeLayout(false);
            this.controlPanel.PerformLayout();
            this.whiteBalancePanel.ResumeLayout(false);
            this.whiteBalancePanel.PerformLayout();
            this.whiteBalanceSelector.ResumeLayout(false);
            this.whiteBalanceSelector.PerformLayout();
            this.basicsPanel.ResumeLayout(false);
            this.basicsPanel.PerformLayout();
            this.buttonPanel.ResumeLayout(false);
            this.buttonPanel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion

        /// <summary>
        /// Run the image processing/updating call on a background thread.
        /// </summary>
        private void DoUpdate()
        {
            // perform the heavy lifting
            updater.RunWorkerAsync(filterInfo);

            // show the processing indicator
            labelProcess.Text = "Processing ...";
            // The indicator is hidden again by OnUpdaterRunWorkerCompleted once the render is
            // shown.
            labelProcess.Visible = true;
        }

        /// <summary>
        /// Cleanup resources before closing.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void OnLoaderDoWork(object sender, DoWorkEventArgs e)
        {
            byte[] data = (byte[])e.Argument;

            // load raw image using turnkey solution
            int start = Environment.TickCount;
            // Nothing is returned; the decoded image stays inside dcraw, and later GetImage and
            // GetIdentifyInfo calls work on it.
            dcraw.ReadImage(data, true);
            Trace.WriteLine(string.Format("ReadImage done in {0} ms", Environment.TickCount - start));
        }

        private void OnLoaderRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (needClose)
            {
                // Close raises FormClosing again, and because this worker is no longer busy the
                // second attempt is not cancelled.
                DialogResult = closeResult;
                Close();
            }
            else
            {
                // the image is loaded with default settings, now we need to process it for preview
                DoUpdate();
            }
        }

        private void OnUpdaterDoWork(object sender, DoWorkEventArgs e)
        {
            // we are passed the filter info as an argument
            byte[] data = null;
            // The boxed copy made when DoUpdate started, not the live field.
            dcraw.FilterInfo filterInfo = (dcraw.FilterInfo)e.Argument;

            // process the image
            int start = Environment.TickCount;
            // The buffer is read later as packed three-byte pixels, loadedImageWidth by
            // loadedImageHeight, with no row padding.
            dcraw.GetImage(out data, filterInfo);
            Trace.WriteLine(string.Format("GetImage done in {0} ms", Environment.TickCount - start));

            e.Result = data;
        }

        private void OnUpdaterRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (needClose)
            {
                DialogResult = closeResult;
                Close();
            }
            else
            {
                if (IsHandleCreated && !IsDisposed)
                {
                    // hide the processing indicator
                    labelProcess.Text = String.Empty;
                    labelProcess.Visible = false;

                    // get image dimensions
                    dcraw.IdentifyInfo identifyInfo = new dcraw.IdentifyInfo();
                    // The buffer's size comes from loadedImageWidth and loadedImageHeight, not
                    // from the imageWidth and imageHeight shown in sizeLabel.
                    dcraw.GetIdentifyInfo(ref identifyInfo);

                    // create a bitmap of the processed image size
                    Bitmap bmp = new Bitmap(identifyInfo.loadedImageWidth, identifyInfo.loadedImageHeight,
                        System.Drawing.Imaging.PixelFormat.Format24bppRgb);
                    BitmapData bitmapData = bmp.LockBits(
                        new Rectangle(new Point(), bmp.Size),
                        System.Drawing.Imaging.ImageLockMode.WriteOnly,
                        System.Drawing.Imaging.PixelFormat.Format24bppRgb);

                    // copy image data
                    byte[] data = (byte[])e.Result;
                    // The decoder packs red, green, blue, while a 24-bit bitmap keeps blue, green,
                    // red, so each pixel's red and blue change places first.
                    for (int i = 0; i < identifyInfo.loadedImageWidth * identifyInfo.loadedImageHeight * 3; i += 3)
                    {
                        byte red = data[i];
                        data[i] = data[i + 2];
                        data[i + 2] = red;
                    }
                    // Bitmap rows are padded to a multiple of 4 bytes, so rows are copied one at a
                    // time: a width of 101 gives 303 data bytes per row but a Stride of 304.
                    IntPtr row = bitmapData.Scan0;
                    for (int y = 0; y < identifyInfo.loadedImageHeight; ++y)
                    {
                        Marshal.Copy(data,
                            y * identifyInfo.loadedImageWidth * 3,
                            row,
                            identifyInfo.loadedImageWidth * 3);

                        row = new IntPtr(row.ToInt64() + bitmapData.Stride);
                    }
                    bmp.UnlockBits(bitmapData);

                    // put the processed image format to the preview box, and free the one before
                    Image shown = previewImage.Image;
                    // The new image is assigned before the old one is disposed, so the PictureBox
                    // never holds a disposed image.
                    previewImage.Image = bmp;
                    if (shown != null)
                        shown.Dispose();

                    // see if we've received a request to update image during last update cycle
                    if (needUpdate)
                    {
                        // Cleared before the new render starts; any number of changes made
                        // meanwhile collapse into this one render, which copies the latest
                        // filterInfo.
                        needUpdate = false;
                        DoUpdate();
                    }
                }
            }
        }

        private void OnFormClosing(object sender, FormClosingEventArgs e)
        {
            // The completion handlers check needClose and close again with the result asked for
            // here. By then both workers are idle, so the close goes through and FreeImage never
            // runs under a worker.
            needClose = true;

            // if a background thread is running, we'll have to wait until it's done
            // and then send it a close message
            if (loader.IsBusy || updater.IsBusy)
            {
                labelProcess.Text = "Closing ...";
                openButton.Enabled = false;
                cancelButton.Enabled = false;
                // Records OK or Cancel from whichever button started the close, for the completion
                // handler to reapply.
                closeResult = DialogResult;
                // When no worker is busy the close goes ahead at once and needClose has no further
                // effect.
                e.Cancel = true;
            }
        }

        private void OnFormClosed(object sender, FormClosedEventArgs e)
        {
            // Runs after the form is gone; the preview bitmap already owns its own copy of the
            // pixels, so nothing shown depends on the decoder's image.
            dcraw.FreeImage();
        }

        #region Event Shunt
        // various events need to be shunted from ValuePanels
        private void OnValueSet(object sender, EventArgs e)
        {
            // calling GetIdentifyInfo will figure out if we have a loaded image or not
            dcraw.IdentifyInfo identifyInfo = new dcraw.IdentifyInfo();
            dcraw.ReturnResult result = dcraw.GetIdentifyInfo(ref identifyInfo);
            if (result == dcraw.ReturnResult.Ok)
            {
                // update image, if loaded
                if (!updater.IsBusy && !loader.IsBusy)
                    DoUpdate();
                else
                    needUpdate = true;
            }
        }
        #endregion

        #region Event Handlers
        /// <summary>
        /// Only updates filterInfo; a render is requested separately through ValueSet. Examples: 50
        /// gives 6.0, -3 gives 1/4, 250 gives 26 and -250 gives 1/251.
        /// </summary>
        private void OnBrightnessValueChanged(object sender, EventArgs e)
        {
            // from [-250..250] to [1/251..26.0]
            if (brightnessValue.Value > 0)
                filterInfo.brightness = (.1f * brightnessValue.Value) + 1f;
            else
                filterInfo.brightness = 1f / (1f - brightnessValue.Value);
        }

        /// <summary>
        /// Like brightness, this only updates filterInfo; -100 gives 27 and 100 gives 227.
        /// </summary>
        private void OnBlacksValueChanged(object sender, EventArgs e)
        {
            // from [-100..100] to [27..227]
            filterInfo.black = blacksValue.Value + 127;
        }

        /// <summary>
        /// Switching buttons raises CheckedChanged on both of them; whichever event comes first
        /// sets the new mode, and the other finds it already matching and returns, so only one
        /// render is requested.
        /// </summary>
        private void OnWhiteBalanceSelectedIndexChanged(object sender, EventArgs e)
        {
            if (autoRadioButton.Checked && filterInfo.whiteBalance != dcraw.WhiteBalance.Average)
            {
                filterInfo.whiteBalance = dcraw.WhiteBalance.Average;
            }
            else if (cameraRadioButton.Checked && filterInfo.whiteBalance != dcraw.WhiteBalance.Camera)
            {
                filterInfo.whiteBalance = dcraw.WhiteBalance.Camera;
            }
            else if (shotRadioButton.Checked && filterInfo.whiteBalance != dcraw.WhiteBalance.Shot)
            {
                filterInfo.whiteBalance = dcraw.WhiteBalance.Shot;
            }
            else
            {
                return;
            }

            // OnValueSet ignores its arguments, so a null sender is enough.
            OnValueSet(null, EventArgs.Empty);
        }
        #endregion

        #region Member Functions
        /// <summary>
        /// The whole file, as the decoder takes it: one byte array.
        /// </summary>
        public byte[] Data
        {
            // Returns the array itself, so changes made by a caller are seen by the dialog too.
            get { return data; }
        }

        public dcraw.FilterInfo FilterInfo
        {
            get
            {
                // Returns a copy, so a caller can't change the dialog's settings through it.
                return filterInfo;
            }
        }
        #endregion

        #region Label Event Handlers
        private void OnDcrawLabelClick(object sender, EventArgs e)
        {
            // open the site
            ProcessStartInfo info = new ProcessStartInfo("http://cybercom.net/~dcoffin/dcraw/");
            // Hands the project's web address to Process.Start so the system opens it.
            Process.Start(info);
        }
        #endregion
    }
}
