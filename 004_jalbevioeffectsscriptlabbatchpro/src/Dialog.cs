/*
 * Lets a user pick a ScriptLab script and an output folder, collect images as thumbnails, and then
 * run the script over each image, saving a PNG copy of each result in that folder. Both text boxes
 * check their contents on every change, and Go! is enabled only when both checks pass. The list of
 * images is held twice: as paths in files, and in the Tags of the PictureBoxes in the thumbnail
 * panel. Go! runs Render on its own thread, and the status and progress helpers pass their calls
 * back to the UI thread. The state field keeps loading, rendering and list editing from
 * overlapping, and the abort flag stops either loop before its next image.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Drawing;
using PaintDotNet;
using jalbevio.effects.common;

namespace jalbevio.effects.scriptlab.batchprocessor
{
    public class Dialog : Form, IScriptLabDialog
    {
        /// <summary>
        /// Only AddImages sets Loading, and only btnOK_Click and Render set Rendering. Handlers
        /// that add, remove or start work check for Idle first.
        /// </summary>
        private enum ExecState { Idle, Loading, Rendering }
        private const string LoadingImagesStatusText = "Loading images... #1 of #2";
        private const string RenderingImageStatusText = "Rendering images... #1 of #2";
        /// <summary>
        /// txtScript_TextChanged trusts this exact text only while tempfile is true, and then
        /// treats sls as already loaded. Typed in by hand otherwise, it is checked like any path
        /// and fails.
        /// </summary>
        private const string LoadedFromScriptLabText = "loaded from scriptlab...";

        /// <summary>
        /// The script applied to every image. It comes from the temp file or from a script path
        /// that loaded successfully.
        /// </summary>
        ScriptLabScript sls;
        /// <summary>
        /// True only while the script came from a /tmp: argument. Any later change to the script
        /// text clears it.
        /// </summary>
        bool tempfile;
        bool validfolder;
        bool abort;
        /// <summary>
        /// validfolder and validscript together decide btnOK.Enabled.
        /// </summary>
        bool validscript;
        ExecState state;
        /// <summary>
        /// Paths already added. It is used to skip duplicates and to decide when the panel is
        /// empty.
        /// </summary>
        List<string> files;
        /// <summary>
        /// The thumbnail the mouse last entered. Remove and Open in the context menu act on it.
        /// </summary>
        PictureBox activepb;
        /// <summary>
        /// A copy of txtFolder.Text taken when Go! is pressed, so the render thread reads a fixed
        /// value instead of the text box.
        /// </summary>
        string outputfolder;
        
        #region script, output folder and rendering

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox txtFolder;
        private System.Windows.Forms.TextBox txtScript;
        private System.Windows.Forms.FlowLayoutPanel thumbspanel;
        private System.Windows.Forms.Button btnBrowseFolder;
        private System.Windows.Forms.Button btnBrowseScript;
        private System.Windows.Forms.Button btnOK;
        public Dialog(string[] args)
        {
            files = new List<string>();
            InitializeComponent();
            
            btnDonate.Image = new Bitmap(typeof(ScriptLab), "images.money.png");
            this.Icon = PaintDotNet.Utility.ImageToIcon(new Bitmap(typeof(ScriptLab), "images.batchprocessor.png"));
            lblinfo.Text = "ScriptLab Batch Processor will not modify any of your images.\nInstead, it will save copies of the images to the Output Folder.";
            
            // Setting Text fires txtFolder_TextChanged, which colours the box by whether the
            // folder exists. Go! stays disabled because validscript is still false.
            txtFolder.Text = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures);
            if (args.Length > 0) // when called from the command line, we expect a temp file
            {
                object tmp = null;
                // The 5-character "/tmp:" prefix is cut off before loading, so "/tmp:C:\a.tmp"
                // loads "C:\a.tmp". Otherwise the whole argument goes into txtScript, and its
                // TextChanged handler checks it as a script path.
                if (args[0].StartsWith("/tmp:") && FileMan.LoadFileBinary(args[0].Substring(5), ref tmp))
                {
                    this.sls = tmp as ScriptLabScript;
                    this.tempfile = true;
                    // tempfile is set before Text so that the handler fired by this assignment
                    // takes its marker branch.
                    this.txtScript.Text = LoadedFromScriptLabText;
                    // Note the odd text.
                    // txtScript.Text is triggering an event that is trying to set some fields
                    // that are already set.  We're just letting the dialog know that we have a file.
                }
                else
                    this.txtScript.Text = args[0];
            }
        }

        /// <summary>
        /// Runs on the thread started by btnOK_Click. One ConfigToken holding the script and the
        /// effect list is shared by every image. Each image is loaded and flattened into dest, run
        /// through the effect in place, wrapped in a new one-layer document and saved as a PNG.
        /// Afterwards the progress bar is reset, the status is cleared, the state returns to Idle
        /// and Abort is hidden.
        /// </summary>
        private void Render()
        {
            abort = false;
            FileType ft = null;
            ConfigToken token = new ConfigToken();
            // A ConfigDialog is created only so that its AvailableEffects can be read.
            Dictionary<string, Type> effects = (new ConfigDialog()).AvailableEffects;
            token.script = this.sls;
            token.effects = effects;
            
            state = ExecState.Rendering;
            
            for (int i = 0; i < files.Count; i++)
            {
                if (abort)
                    break;
                // For the third of ten images this reads "Rendering images... 3 of 10".
                SetStatusText(RenderingImageStatusText.Replace("#1", (i+1).ToString()).Replace("#2", files.Count.ToString()));
                
                // The input path is read from the Tag of the i-th control in the thumbnail panel.
                string inputFileName = (string)this.thumbspanel.Controls[i].Tag;
                using (Document doc = FileMan.LoadDocument(null, inputFileName, ref ft, null))
                {
                    using (Surface backsurf = new Surface(doc.Size))
                    using (Surface dest = new Surface(doc.Size))
                    {
                        ScriptLab fx = new ScriptLab();
                        fx.Dialog = this;
                        // The flattened image goes into dest first. The environment then sets
                        // default colours, a brush width of 2 and a selection covering all of
                        // dest, so the script works on the whole picture.
                        doc.Render(new RenderArgs(dest));
                        // set environment and token info
                        fx.EnvironmentParameters = new PaintDotNet.Effects.EffectEnvironmentParameters(default(ColorBgra), default(ColorBgra), 2.0f, new PdnRegion(dest.Bounds), dest);
                        // The same surface is passed as both source and destination, and the only
                        // rectangle is its full bounds, so the result replaces the flattened
                        // pixels.
                        fx.Render(token, new RenderArgs(dest), new RenderArgs(dest), new Rectangle[] { dest.Bounds });
                        using (Document doc2 = new Document(doc.Size))
                        {
                            doc2.Layers.Add(new BitmapLayer(dest));
                            // The name keeps the input's file name, changes the extension to .png
                            // and places it in the output folder. For example, C:\in\cat.jpg with
                            // the folder D:\out becomes D:\out\cat.png, and the input
                            // D:\out\cat.png becomes D:\out\cat - Copy.png.
                            string outputFileName = Path.Combine(this.outputfolder, Path.ChangeExtension(Path.GetFileName(inputFileName), ".png"));
                            // A PNG picture in the output folder itself is not replaced; its copy
                            // gets a name of its own.
                            if (string.Equals(Path.GetFullPath(outputFileName), Path.GetFullPath(inputFileName), StringComparison.OrdinalIgnoreCase))
                                outputFileName = Path.Combine(this.outputfolder, Path.GetFileNameWithoutExtension(inputFileName) + " - Copy.png");
                            // StreamWriter creates or overwrites the file. Only its BaseStream is
                            // used, so the PNG bytes are written directly.
                            using (StreamWriter sw = new StreamWriter(outputFileName))
                            {
                                PngFileType pft = new PngFileType();
                                // backsurf is a scratch surface, the size of the image, that is
                                // handed to Save.
                                pft.Save(doc2, sw.BaseStream, pft.CreateDefaultSaveConfigToken(), backsurf, null, false);
                            }
                        }
                    }
                }
            }
            // This is called from the render thread, so it takes the InvokeRequired path.
            ResetProgressBarValue();
            
            SetStatusText("");
            state = ExecState.Idle;
            OnFinishedRendering();
        }
        
        private void btnDonate_Click(object sender, EventArgs e)
        {
            PdnInfo.OpenUrl(this, @"http://plugins.example/donate.html");
        }

        /// <summary>
        /// Runs on every edit. A pink background means the folder does not exist. Both text
        /// handlers recompute btnOK.Enabled from both flags, so neither box can enable Go! on its
        /// own.
        /// </summary>
        private void txtFolder_TextChanged(object sender, EventArgs e)
        {
            if (Directory.Exists(txtFolder.Text))
            {
                txtFolder.BackColor = SystemColors.Window;
                validfolder = true;
            }
            else
            {
                txtFolder.BackColor = Color.LightPink;
                validfolder = false;
            }
            btnOK.Enabled = (validscript && validfolder);
        }

        private void txtScript_TextChanged(object sender, EventArgs e)
        {
            // Marker branch: the script is already in sls, so the text is only styled grey and
            // italic and marked valid.
            if (tempfile && txtScript.Text == LoadedFromScriptLabText)
            {
                txtScript.Font = new Font(txtScript.Font, FontStyle.Italic);
                txtScript.ForeColor = SystemColors.GrayText;
                txtScript.BackColor = SystemColors.Window;
                validscript = true;
            }
            else
            {

                txtScript.ForeColor = SystemColors.WindowText;
                txtScript.Font = new Font(txtScript.Font, FontStyle.Regular);
                // Any other text leaves temp-file mode for good, so retyping the marker later is
                // not taken as a loaded script.
                tempfile = false;
                // tmp starts as the current sls and is passed by ref. sls is replaced only if the
                // file exists, loads, and holds a ScriptLabScript. On failure sls stays as it was,
                // but validscript becomes false.
                object tmp = sls;
                
                if (File.Exists(txtScript.Text) && FileMan.LoadFileBinary(txtScript.Text, ref tmp) && tmp is ScriptLabScript)
                {
                    txtScript.BackColor = SystemColors.Window;
                    this.sls = tmp as ScriptLabScript;
                    validscript = true;
                }
                else
                {
                    txtScript.BackColor = Color.LightPink;
                    validscript = false;
                }
            }
            btnOK.Enabled = (validscript && validfolder);
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // One batch at a time: Go! does nothing while images load or render.
            if (state != ExecState.Idle)
                return;
            btnCancel.Visible = true;
            // The state is set before the thread starts, so a second click or the context menu is
            // refused even before Render begins.
            state = ExecState.Rendering;
            outputfolder = txtFolder.Text;
            System.Threading.Thread thrd = new System.Threading.Thread(Render);
            // The render thread gets above-normal priority.
            thrd.Priority = System.Threading.ThreadPriority.AboveNormal;

            thrd.Start(); 
        }

        private void btnBrowseScript_Click(object sender, EventArgs e)
        {
            OpenFileDialog ofd = new OpenFileDialog();
            ofd.Title = "Load User Script";
            ofd.DefaultExt = ".sls";
            ofd.Filter = "ScriptLab Script (*.SLS)|*.sls";
            ofd.Multiselect = false;
            if (ofd.ShowDialog(this) == DialogResult.OK)
            {
                // The chosen path is not loaded here. Assigning it fires txtScript_TextChanged,
                // which loads and checks it.
                this.txtScript.Text = ofd.FileName;
            }
            
        }

        private void btnBrowseFolder_Click(object sender, EventArgs e)
        {
            FolderBrowserDialog fbd = new FolderBrowserDialog();
            // The browser opens at the folder currently typed.
            fbd.SelectedPath = txtFolder.Text;
            fbd.Description = "Choose the folder where you want ScriptLab Batch Processor to save the completed images";
            if (fbd.ShowDialog(this) == DialogResult.OK)
            {
                txtFolder.Text = fbd.SelectedPath;
            }
        }
        #endregion

        #region image area
        
        /// <summary>
        /// Double-clicking the panel is a shortcut to adding images, allowed only while Idle.
        /// </summary>
        private void thumbspanel_DoubleClick(object sender, EventArgs e)
        {
            if (state == ExecState.Idle)
                AddImages();
        }
        
        /// <summary>
        /// Runs on the UI thread. The load progress callback calls Application.DoEvents, which
        /// keeps the window and the Abort button responsive during long loads. Each chosen path
        /// that is not already listed becomes a 75x75 thumbnail whose Tag holds the path.
        /// </summary>
        private void AddImages()
        {
            abort = false;
            string[] results;
            FileType fType = null;
            if (FileMan.ChooseImageFiles(this, out results, true,Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)) == DialogResult.OK)
            {
                state = ExecState.Loading;
                btnCancel.Visible = true;
                // The hint label is removed before thumbnails are added. RemoveImage and
                // ClearImages put it back when the list empties.
                this.thumbspanel.Controls.Remove(lblFPinfo);
                // The maximum is 100 because the load callback reports a percentage.
                pbar.Maximum = 100;
                for (int i = 0; i < results.Length; i++)
                {
                    if (abort)
                        break;
                    lblStatus.Text = LoadingImagesStatusText.Replace("#1", (i+1).ToString()).Replace("#2", results.Length.ToString());
                    string s = results[i];
                    // Duplicate paths are skipped without notice.
                    if (!files.Contains(s))
                    {
                        files.Add(s);
                        using (Document doc = FileMan.LoadDocument(null, s, ref fType, new ProgressEventHandler(loadimages_ProgressCallback)))
                        {
                            using (Surface dest = new Surface(doc.Size))
                            {
                                doc.Render(new RenderArgs(dest), true);
                                // The thumbnail size is computed from the document size and 75, to
                                // suit the 75x75 box below.
                                Size thSize = PaintDotNet.Utility.ComputeThumbnailSize(doc.Size, 75);
                                using (Surface src = new Surface(thSize))
                                {
                                    src.FitSurface(ResamplingAlgorithm.SuperSampling, dest);
                                    PictureBox pb = new PictureBox();
                                    pb.Size = new Size(75, 75);
                                    pb.SizeMode = PictureBoxSizeMode.CenterImage;
                                    pb.BorderStyle = BorderStyle.FixedSingle;
                                    pb.MouseEnter += new EventHandler(pb_MouseEnter);
                                    pb.MouseLeave += new EventHandler(pb_MouseLeave);
                                    // Both handlers run on every click. Only ShowContextMenu acts,
                                    // and only for a right click while Idle.
                                    pb.MouseClick += new MouseEventHandler(ShowContextMenu);
                                    pb.MouseClick += new MouseEventHandler(pb_MouseClick);
                                    pb.Paint += new PaintEventHandler(pb_Paint);
                                    pb.Tag = s;
                                    Bitmap bmp;
                                    // The copy gives the PictureBox pixels of its own, which stay
                                    // valid after src is disposed when the using block ends.
                                    using (Bitmap aliased = src.CreateAliasedBitmap())
                                        bmp = new Bitmap(aliased);
                                    pb.Image = bmp;
                                    thumbspanel.Controls.Add(pb);
                                }
                            }
                        }
                    }
                }
                lblStatus.Text = "";
                state = ExecState.Idle;
                pbar.Value = 0;
                btnCancel.Visible = false;
            }
        }

        void pb_Paint(object sender, PaintEventArgs e)
        {
        }

        void pb_MouseClick(object sender, MouseEventArgs e)
        {
            
        }

        /// <summary>
        /// Disposes both the bitmap and the control. The hint label comes back once the last image
        /// is removed.
        /// </summary>
        void RemoveImage(PictureBox pb)
        {
            thumbspanel.Controls.Remove(pb);
            // Removing by the Tag path keeps files in step with the panel.
            files.Remove((string)pb.Tag);
            pb.Image.Dispose();
            pb.Dispose();
            if (files.Count == 0)
                thumbspanel.Controls.Add(lblFPinfo);
        }
        
        void ClearImages()
        {
            // ToList takes a snapshot first, because disposing a control removes it from the
            // Controls collection being enumerated.
            foreach (PictureBox pb in thumbspanel.Controls.OfType<PictureBox>().ToList())
            {
                pb.Image.Dispose();
                pb.Dispose();
            }
            thumbspanel.Controls.Clear();
            thumbspanel.Controls.Add(lblFPinfo);
            files.Clear(); 
        }

        /// <summary>
        /// Detaching pb_ActivePaint ends the repaint loop. activepb still points at this thumbnail,
        /// so the menu keeps working on it.
        /// </summary>
        void pb_MouseLeave(object sender, EventArgs e)
        {
            ((PictureBox)sender).Paint -= new PaintEventHandler(pb_ActivePaint);
            ((PictureBox)sender).Invalidate();
        }

        /// <summary>
        /// Each enter adds one pb_ActivePaint handler and each leave removes one, so the pulsing
        /// highlight runs only while the mouse is over the thumbnail.
        /// </summary>
        void pb_MouseEnter(object sender, EventArgs e)
        {
            ((PictureBox)sender).Paint += new PaintEventHandler(pb_ActivePaint);
            activepb = (PictureBox)sender;
            ((PictureBox)sender).Invalidate();
        }

        /// <summary>
        /// Draws a pulsing highlight. Alpha is 64·sin(ticks·2e-7)+128, which ranges from 64 to 192.
        /// Ticks are 100 ns, so the phase advances 2 radians a second and one full cycle takes
        /// about 3.1 seconds. Invalidating inside Paint keeps the redraws going, and DoEvents lets
        /// other messages through between them. While loading or rendering, no overlay is drawn and
        /// the loop stops.
        /// </summary>
        void pb_ActivePaint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            if (state == ExecState.Idle)
            {
                long tick = System.DateTime.Now.Ticks;
                byte val = (byte)((64.0 * Math.Sin(tick * 0.0000002)) + 128);
                using (SolidBrush brush = new SolidBrush(Color.FromArgb(val, SystemColors.Highlight)))
                    e.Graphics.FillRectangle(brush, e.ClipRectangle);
                Application.DoEvents();
                ((PictureBox)sender).Invalidate();
            }
        }
        #endregion
        #region ProgressReporting
        private void loadimages_ProgressCallback(object sender, ProgressEventArgs e)
        {
            // The percentage is truncated to an int, within the maximum of 100 that AddImages set.
            this.pbar.Value = (int)e.Percent;
            Application.DoEvents();
        }
        #endregion

        /// <summary>
        /// Shared by the panel and every thumbnail. The menu is built on each right click: Add is
        /// always present, Remove and Open appear only on a thumbnail, and Clear appears only when
        /// images exist.
        /// </summary>
        void ShowContextMenu(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Right && state == ExecState.Idle)
            {
                ContextMenuStrip picclick = new ContextMenuStrip();
                picclick.Items.Add("Add Images...", null, new EventHandler(addimagesmenuitem_Click));

                if (sender is PictureBox)
                {
                    picclick.Items.Add(new ToolStripSeparator());
                    picclick.Items.Add("Remove Image", null, new EventHandler(removeimagemenuitem_Click));
                    picclick.Items.Add("Open Image in Paint.NET", null, new EventHandler(openimageinpaintdotnetmenuitem_Click));
                }
                if (files.Count > 0)
                {
                    picclick.Items.Add(new ToolStripSeparator());
                    picclick.Items.Add("Clear", null, new EventHandler(clearimagesmenuitem_Click));
                }
                // The menu opens at the click point, relative to the control that was clicked.
                picclick.Show((Control)sender, e.Location);
            }
        }

        void addimagesmenuitem_Click(object sender, EventArgs e)
        {
            this.AddImages();
        }

        void removeimagemenuitem_Click(object sender, EventArgs e)
        {
            this.RemoveImage(activepb);
        }
        
        void openimageinpaintdotnetmenuitem_Click(object sender, EventArgs e)
        {
            // Paint.NET's install folder is read from the registry. If the value is missing, a
            // message is shown and nothing is started.
            string targetdir = (string)Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Paint.NET", "TARGETDIR", null);
            if (targetdir == null)
            {
                MessageBox.Show(this, "Paint.NET could not be found: its folder is not in the registry.", "ScriptLab Batch Processor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            string paintdotnetexePath = System.IO.Path.Combine(targetdir, "PaintDotNet.exe");
            // The path is wrapped in quotes so that spaces in it survive as a single argument.
            System.Diagnostics.Process.Start(paintdotnetexePath, "\"" + this.activepb.Tag + "\"");
        }

        void clearimagesmenuitem_Click(object sender, EventArgs e)
        {
            this.ClearImages();
        }



        private delegate void SetStatusTextCallback(string text);
        /// <summary>
        /// From another thread, BeginInvoke posts the update without waiting for the UI. Any
        /// exception, such as one raised when the window's handle no longer exists, is dropped.
        /// </summary>
        private void SetStatusText(string text)
        {
            if (this.InvokeRequired)
            {
                try
                {
                    this.BeginInvoke(new SetStatusTextCallback(this.SetStatusText), new object[] { text });
                }
                catch
                {
                    return;
                }
            }
            else
            {
                lblStatus.Text = text;
            }
        }

        #region IScriptLabDialog Members
        
        /// <summary>
        /// From another thread, a background helper thread makes the blocking Invoke, so the caller
        /// never waits on the UI. On the UI thread, values of zero or less are ignored.
        /// </summary>
        public void SetProgressBarMaximum(int Maximum)
        {
            if (this.InvokeRequired)
            {
                System.Threading.Thread thrd = new System.Threading.Thread(new System.Threading.ParameterizedThreadStart(_SetProgressBarMaximum));
                thrd.IsBackground = true;
                thrd.Start(Maximum);
            }
            else
            {
                if (Maximum > 0)
                    this.pbar.Maximum = Maximum;
            }
        }
        /// <summary>
        /// Runs on the helper thread. Invoke re-enters SetProgressBarMaximum on the UI thread,
        /// where the else branch applies the value. Failures are swallowed.
        /// </summary>
        private void _SetProgressBarMaximum(object maximum)
        {
            SetProgressBarMaximumCallback d = new SetProgressBarMaximumCallback(this.SetProgressBarMaximum);
            try
            {
                this.Invoke(d, new object[] { (int)maximum});
            }
            catch
            {
                return;
            }
        }

        /// <summary>
        /// Uses the same helper-thread pattern as SetProgressBarMaximum, but the value is applied
        /// without any range check.
        /// </summary>
        public void SetProgressBarValue(int Value)
        {
            if (this.InvokeRequired)
            {
                System.Threading.Thread thrd = new System.Threading.Thread(new System.Threading.ParameterizedThreadStart(_SetProgressBarValue));
                thrd.IsBackground = true;
                thrd.Start(Value);
            }
            else
            {
                this.pbar.Value = Value;
            }
        }
        private void _SetProgressBarValue(object value)
        {
            SetProgressBarValueCallback d = new SetProgressBarValueCallback (this.SetProgressBarValue);
            try
            {
                
                this.Invoke(d, new object[] { (int)value});
            }
            catch
            {
                return;
            }
        }

        /// <summary>
        /// Uses the same pattern. Render calls this once, after its loop ends.
        /// </summary>
        public void ResetProgressBarValue()
        {
            if (this.InvokeRequired)
            {
                System.Threading.Thread thrd = new System.Threading.Thread(new System.Threading.ThreadStart(_ResetProgressBarValue));
                thrd.IsBackground = true;
                thrd.Start();
            }
            else
            {
                this.pbar.Value = 0;
            }
        }
        private void _ResetProgressBarValue()
        {
            ResetProgressBarValueCallBack d = new ResetProgressBarValueCallBack(this.ResetProgressBarValue);
            try
            {
                this.Invoke(d);
            }
            catch
            {
                return;
            }
        }

        /// <summary>
        /// Uses the same pattern. The value stops at Maximum instead of going past it.
        /// </summary>
        public void IncrementProgressBarValue()
        {
            if (this.InvokeRequired)
            {
                System.Threading.Thread thrd = new System.Threading.Thread(new System.Threading.ThreadStart(_IncrementProgressBarValue));
                thrd.IsBackground = true;
                thrd.Start();
            }
            else
            {
                if (this.pbar.Value < this.pbar.Maximum)
                    this.pbar.Value += 1;
            }
        }
        private void _IncrementProgressBarValue()
        {
            IncrementProgressBarValueCallBack d = new IncrementProgressBarValueCallBack(this.IncrementProgressBarValue);
            try
            {
                this.Invoke(d);
            }
            catch
            {
                return;
            }
        }
        private delegate void SetProgressBarMaximumCallback(int maximum);
        private delegate void SetProgressBarValueCallback(int value);
        private delegate void ResetProgressBarValueCallBack();
        private delegate void IncrementProgressBarValueCallBack();

        private delegate void OnFinishedRenderingCallback();
        /// <summary>
        /// Uses the same helper-thread pattern through an anonymous delegate. On the UI thread it
        /// hides Abort once rendering ends.
        /// </summary>
        private void OnFinishedRendering()
        {
            if (this.InvokeRequired)
            {
                System.Threading.Thread thrd = new System.Threading.Thread(new System.Threading.ThreadStart(delegate() {
                    OnFinishedRenderingCallback d = new OnFinishedRenderingCallback(this.OnFinishedRendering);
                    try
                    {
                        this.Invoke(d);
                    }
                    catch
                    {
                        return;
                    }
                }));
                thrd.IsBackground = true;
                thrd.Start();
            }
            else
            {
                btnCancel.Visible = false;
            }
        }

        /// <summary>
        /// Always false for this dialog.
        /// </summary>
        public bool UserPressedOK
        {
            get
            {
                return false;
            }
        }
        #endregion

        /// <summary>
        /// Only sets the flag. The loop in Render or AddImages finishes the current image and stops
        /// before the next one.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            btnCancel.Visible = false;
            abort = true;
        }

        /// <summary>
        /// Closing the window sets abort, so a running loop stops before its next image.
        /// </summary>
        private void Dialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            abort = true;
        }

        /// <summary>
        /// components is never assigned in InitializeComponent, so the null check guards the
        /// Dispose call.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.txtFolder = new System.Windows.Forms.TextBox();
            this.txtScript = new System.Windows.Forms.TextBox();
            this.thumbspanel = new System.Windows.Forms.FlowLayoutPanel();
            this.lblFPinfo = new System.Windows.Forms.Label();
            this.btnBrowseFolder = new System.Windows.Forms.Button();
            this.btnBrowseScript = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.btnDonate = new System.Windows.Forms.ToolStripButton();
            this.pbar = new System.Windows.Forms.ToolStripProgressBar();
            this.lblStatus = new System.Windows.Forms.ToolStripStatusLabel();
            this.lblinfo = new System.Windows.Forms.Label();
            this.btnCancel = new System.Windows.Forms.Button();
            this.thumbspanel.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(11, 5);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(74, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Output Folder:";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(1, 25);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(85, 13);
            this.label2.TabIndex = 1;
            this.label2.Text = "ScriptLab Script:";
            // 
            // txtFolder
            // 
            this.txtFolder.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.txtFolder.BackColor = System.Drawing.Color.LightPink;
            this.txtFolder.Location = new System.Drawing.Point(83, 2);
            this.txtFolder.Name = "txtFolder";
            this.txtFolder.Size = new System.Drawing.Size(490, 20);
            this.txtFolder.TabIndex = 2;
            this.txtFolder.TextChanged += new System.EventHandler(this.txtFolder_TextChanged);
            // 
            // txtScript
            // 
            this.txtScript.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.txtScript.BackColor = System.Drawing.Color.LightPink;
            this.txtScript.Location = new System.Drawing.Point(83, 22);
            this.txtScript.Name = "txtScript";
            this.txtScript.Size = new System.Drawing.Size(490, 20);
            this.txtScript.TabIndex = 3;
            this.txtScript.TextChanged += new System.EventHandler(this.txtScript_TextChanged);
            // 
            // thumbspanel
            // 
            this.thumbspanel.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.thumbspanel.AutoScroll = true;
            this.thumbspanel.BackColor = System.Drawing.SystemColors.Window;
            this.thumbspanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.thumbspanel.Controls.Add(this.lblFPinfo);
            this.thumbspanel.Location = new System.Drawing.Point(6, 48);
            this.thumbspanel.Name = "thumbspanel";
            this.thumbspanel.Padding = new System.Windows.Forms.Padding(0, 0, 3, 0);
            this.thumbspanel.Size = new System.Drawing.Size(589, 245);
            this.thumbspanel.TabIndex = 4;
            this.thumbspanel.DoubleClick += new System.EventHandler(this.thumbspanel_DoubleClick);
            this.thumbspanel.MouseClick += new System.Windows.Forms.MouseEventHandler(this.ShowContextMenu);
            // 
            // lblFPinfo
            // 
            this.lblFPinfo.AutoSize = true;
            this.lblFPinfo.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblFPinfo.Location = new System.Drawing.Point(3, 0);
            this.lblFPinfo.Name = "lblFPinfo";
            this.lblFPinfo.Size = new System.Drawing.Size(168, 16);
            this.lblFPinfo.TabIndex = 9;
            this.lblFPinfo.Text = "Right-click to add images...";
            // 
            // btnBrowseFolder
            // 
            this.btnBrowseFolder.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnBrowseFolder.Location = new System.Drawing.Point(573, 1);
            this.btnBrowseFolder.Name = "btnBrowseFolder";
            this.btnBrowseFolder.Size = new System.Drawing.Size(28, 21);
            this.btnBrowseFolder.TabIndex = 1;
            this.btnBrowseFolder.Text = "...";
            this.btnBrowseFolder.UseVisualStyleBackColor = true;
            this.btnBrowseFolder.Click += new System.EventHandler(this.btnBrowseFolder_Click);
            // 
            // btnBrowseScript
            // 
            this.btnBrowseScript.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnBrowseScript.Location = new System.Drawing.Point(573, 21);
            this.btnBrowseScript.Name = "btnBrowseScript";
            this.btnBrowseScript.Size = new System.Drawing.Size(28, 21);
            this.btnBrowseScript.TabIndex = 5;
            this.btnBrowseScript.Text = "...";
            this.btnBrowseScript.UseVisualStyleBackColor = true;
            this.btnBrowseScript.Click += new System.EventHandler(this.btnBrowseScript_Click);
            // 
            // btnOK
            // 
            this.btnOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnOK.Location = new System.Drawing.Point(514, 299);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 6;
            this.btnOK.Text = "Go!";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.btnDonate,
            this.pbar,
            this.lblStatus});
            this.statusStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow;
            this.statusStrip1.Location = new System.Drawing.Point(0, 325);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(601, 22);
            this.statusStrip1.SizingGrip = false;
            this.statusStrip1.TabIndex = 7;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // btnDonate
            // 
            this.btnDonate.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.btnDonate.Name = "btnDonate";
            this.btnDonate.Size = new System.Drawing.Size(52, 20);
            this.btnDonate.Text = "Donate!";
            this.btnDonate.Click += new System.EventHandler(this.btnDonate_Click);
            // 
            // pbar
            // 
            this.pbar.Name = "pbar";
            this.pbar.Size = new System.Drawing.Size(290, 16);
            // 
            // lblStatus
            // 
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(0, 17);
            // 
            // lblinfo
            // 
            this.lblinfo.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.lblinfo.AutoSize = true;
            this.lblinfo.Location = new System.Drawing.Point(9, 295);
            this.lblinfo.Name = "lblinfo";
            this.lblinfo.Size = new System.Drawing.Size(0, 13);
            this.lblinfo.TabIndex = 8;
            // 
            // btnCancel
            // 
            this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCancel.Location = new System.Drawing.Point(433, 299);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 9;
            this.btnCancel.Text = "Abort";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Visible = false;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // Dialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(601, 347);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.lblinfo);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnBrowseScript);
            this.Controls.Add(this.btnBrowseFolder);
            this.Controls.Add(this.thumbspanel);
            this.Controls.Add(this.txtScript);
            this.Controls.Add(this.txtFolder);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.MinimumSize = new System.Drawing.Size(617, 302);
            this.Name = "Dialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ScriptLab Batch Processor";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dialog_FormClosing);
            this.thumbspanel.ResumeLayout(false);
            this.thumbspanel.PerformLayout();
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.Label lblinfo;
        private System.Windows.Forms.ToolStripButton btnDonate;
        /// <summary>
        /// Shared by both phases: loading sets its maximum to 100, and the IScriptLabDialog methods
        /// drive it during rendering.
        /// </summary>
        private System.Windows.Forms.ToolStripProgressBar pbar;
        private System.Windows.Forms.ToolStripStatusLabel lblStatus;
        /// <summary>
        /// The hint shown in the empty thumbnail panel. It is taken out and put back as images are
        /// added or removed.
        /// </summary>
        private System.Windows.Forms.Label lblFPinfo;
        private System.Windows.Forms.Button btnCancel;


    }
}
