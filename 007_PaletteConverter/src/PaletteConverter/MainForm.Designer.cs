namespace PaletteConverter
{
    partial class MainForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.mainMenu = new System.Windows.Forms.MenuStrip();
            this.paletteContainer = new System.Windows.Forms.Panel();
            this.colourPicker = new PaletteConverter.Controls.ColourPicker();
            this.palette = new PaletteConverter.Palette();
            this.paletteContainer.SuspendLayout();
            this.SuspendLayout();
            // 
            // mainMenu
            // 
            this.mainMenu.Location = new System.Drawing.Point(0, 0);
            this.mainMenu.Name = "mainMenu";
            this.mainMenu.Size = new System.Drawing.Size(736, 24);
            this.mainMenu.TabIndex = 0;
            this.mainMenu.Text = "menuStrip1";
            // 
            // paletteContainer
            // 
            this.paletteContainer.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.paletteContainer.AutoScroll = true;
            this.paletteContainer.Controls.Add(this.palette);
            this.paletteContainer.Location = new System.Drawing.Point(0, 24);
            this.paletteContainer.Name = "paletteContainer";
            this.paletteContainer.Size = new System.Drawing.Size(512, 375);
            this.paletteContainer.TabIndex = 3;
            // 
            // colourPicker
            // 
            this.colourPicker.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.colourPicker.CursorPos = new System.Drawing.Point(50, 40);
            this.colourPicker.Location = new System.Drawing.Point(518, 27);
            this.colourPicker.Name = "colourPicker";
            this.colourPicker.SelectedColour = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(0)))));
            this.colourPicker.Size = new System.Drawing.Size(214, 272);
            this.colourPicker.TabIndex = 4;
            this.colourPicker.SelectedColourChanged += new System.EventHandler(this.colourPicker_SelectedColourChanged);
            // 
            // palette
            // 
            this.palette.HorizColours = 25;
            this.palette.Location = new System.Drawing.Point(3, 3);
            this.palette.Name = "palette";
            this.palette.Size = new System.Drawing.Size(365, 155);
            this.palette.TabIndex = 2;
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Silver;
            this.ClientSize = new System.Drawing.Size(736, 399);
            this.Controls.Add(this.colourPicker);
            this.Controls.Add(this.paletteContainer);
            this.Controls.Add(this.mainMenu);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MainMenuStrip = this.mainMenu;
            this.MinimumSize = new System.Drawing.Size(750, 420);
            this.Name = "MainForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Palette Converter";
            this.Load += new System.EventHandler(this.MainForm_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
            this.Resize += new System.EventHandler(this.MainForm_Resize);
            this.paletteContainer.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.MenuStrip mainMenu;
        private Palette palette;
        private System.Windows.Forms.Panel paletteContainer;
        private PaletteConverter.Controls.ColourPicker colourPicker;

    }
}
