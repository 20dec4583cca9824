/*
 * A Paint.NET effect that boosts local contrast. Render first blurs the source into the
 * destination with UnfocusEffect at the token's radius. It then rewrites each selected pixel by
 * adding the gap between its own intensity and the blurred intensity, scaled by Amount and faded
 * near pure white and pure black according to the smoothing setting. The dialog keeps each
 * trackbar and its numeric box in step and publishes every change through FinishTokenUpdate. When
 * the token's flag is false, Render copies the source unchanged, and the Review button uses this
 * for a before/after view.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using PaintDotNet;
using PaintDotNet.PropertySystem;
using PaintDotNet.Effects;

namespace LocalContrast
{
  public class EffectPluginConfigToken : EffectConfigToken
  {
    /// <summary>
    /// Blur radius handed to UnfocusEffect; the dialog limits it to 1–200.
    /// </summary>
    public int Radius;
    /// <summary>
    /// Strength as a percentage, 0–200; Render divides it by 100.
    /// </summary>
    public int Amount;
    /// <summary>
    /// Smoothing level, 0–10. The value 5 is neutral, lower values keep some effect at the
    /// extremes, and higher values widen the protected bands.
    /// </summary>
    public int Protect;
    /// <summary>
    /// When false, Render copies the source instead of processing it.
    /// </summary>
    public bool checkBox1;
    public EffectPluginConfigToken()
    {
      // These defaults match the designer values and the values buttonReset restores.
      this.Radius = 60;
      this.Amount = 20;
      this.Protect = 5;
      this.checkBox1 = true;
    }
    protected EffectPluginConfigToken(EffectPluginConfigToken copyMe)
      : base(copyMe)
    {
      this.Radius = copyMe.Radius;
      this.Amount = copyMe.Amount;
      this.Protect = copyMe.Protect;
      this.checkBox1 = copyMe.checkBox1;
    }
    public override object Clone()
    {
      return new EffectPluginConfigToken(this);
    }
  }

  public class EffectPluginConfigDialog : EffectConfigDialog
  {
    private Button buttonOK;
    private TrackBar Radius;
    private NumericUpDown RadiusUpDown;
    private Label label1;
    private Label label5;
    private NumericUpDown AmountUpDown;
    private TrackBar Amount;
    private Button buttonReset;
    private Button buttonReview;
    private CheckBox checkBox1;
    private Label label2;
    private NumericUpDown ProtectUpDown;
    private TrackBar Protect;
    private Button buttonCancel;

    public EffectPluginConfigDialog()
    {
      this.InitializeComponent();
    }

    protected override void InitialInitToken()
    {
      this.theEffectToken = new EffectPluginConfigToken ();
    }

    /// <summary>
    /// Copies the control values into the shared token that the base dialog passes to Render. Where
    /// a field is assigned twice, the later line decides the stored value.
    /// </summary>
    protected override void InitTokenFromDialog()
    {
      ((EffectPluginConfigToken)this.EffectToken).Radius = (int)this.RadiusUpDown.Value;
      ((EffectPluginConfigToken) this.EffectToken).Radius = this.Radius.Value;
      ((EffectPluginConfigToken) this.EffectToken).Amount = this.Amount.Value;
      ((EffectPluginConfigToken) this.EffectToken).Amount = (int) this.AmountUpDown.Value;
      ((EffectPluginConfigToken)this.EffectToken).Protect = this.Protect.Value;
      ((EffectPluginConfigToken)this.EffectToken).Protect = (int)this.ProtectUpDown.Value;
     ((EffectPluginConfigToken) this.EffectToken).checkBox1 = this.checkBox1.Checked;
   }

    /// <summary>
    /// Sets only the numeric boxes. Their ValueChanged handlers then move the matching trackbars.
    /// </summary>
    protected override void InitDialogFromToken (EffectConfigToken effectToken)
    {
      EffectPluginConfigToken newToken = (EffectPluginConfigToken) effectToken;
      this.RadiusUpDown.Value = newToken.Radius;
      this.AmountUpDown.Value = newToken.Amount;
      this.ProtectUpDown.Value = newToken.Protect;
      this.checkBox1.Checked = newToken.checkBox1;
    }

    private void InitializeComponent()
    {
      this.buttonCancel = new System.Windows.Forms.Button();
      this.buttonOK = new System.Windows.Forms.Button();
      this.Radius = new System.Windows.Forms.TrackBar();
      this.RadiusUpDown = new System.Windows.Forms.NumericUpDown();
      this.label1 = new System.Windows.Forms.Label();
      this.label5 = new System.Windows.Forms.Label();
      this.AmountUpDown = new System.Windows.Forms.NumericUpDown();
      this.Amount = new System.Windows.Forms.TrackBar();
      this.buttonReset = new System.Windows.Forms.Button();
      this.buttonReview = new System.Windows.Forms.Button();
      this.checkBox1 = new System.Windows.Forms.CheckBox();
      this.label2 = new System.Windows.Forms.Label();
      this.ProtectUpDown = new System.Windows.Forms.NumericUpDown();
      this.Protect = new System.Windows.Forms.TrackBar();
      ((System.ComponentModel.ISupportInitialize)(this.Radius)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.RadiusUpDown)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.AmountUpDown)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.Amount)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.ProtectUpDown)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.Protect)).BeginInit();
      this.SuspendLayout();
      // 
      // buttonCancel
      // 
      this.buttonCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
      this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.buttonCancel.Location = new System.Drawing.Point(257, 205);
      this.buttonCancel.Name = "buttonCancel";
      this.buttonCancel.Size = new System.Drawing.Size(75, 23);
      this.buttonCancel.TabIndex = 1;
      this.buttonCancel.Text = "Cancel";
      this.buttonCancel.UseVisualStyleBackColor = true;
      this.buttonCancel.Click += new System.EventHandler(this.buttonCancel_Click);
      // 
      // buttonOK
      // 
      this.buttonOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
      this.buttonOK.Location = new System.Drawing.Point(176, 205);
      this.buttonOK.Name = "buttonOK";
      this.buttonOK.Size = new System.Drawing.Size(75, 23);
      this.buttonOK.TabIndex = 2;
      this.buttonOK.Text = "OK";
      this.buttonOK.UseVisualStyleBackColor = true;
      this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
      // 
      // Radius
      // 
      this.Radius.LargeChange = 10;
      this.Radius.Location = new System.Drawing.Point(28, 91);
      this.Radius.Maximum = 200;
      this.Radius.Minimum = 1;
      this.Radius.Name = "Radius";
      this.Radius.Size = new System.Drawing.Size(227, 45);
      this.Radius.TabIndex = 13;
      this.Radius.TabStop = false;
      this.Radius.TickFrequency = 10;
      this.Radius.Value = 60;
      this.Radius.Scroll += new System.EventHandler(this.Radius_Scroll);
      // 
      // RadiusUpDown
      // 
      this.RadiusUpDown.Location = new System.Drawing.Point(261, 91);
      this.RadiusUpDown.Maximum = new decimal(new int[] {
            200,
            0,
            0,
            0});
      this.RadiusUpDown.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
      this.RadiusUpDown.Name = "RadiusUpDown";
      this.RadiusUpDown.Size = new System.Drawing.Size(48, 20);
      this.RadiusUpDown.TabIndex = 4;
      this.RadiusUpDown.Value = new decimal(new int[] {
            60,
            0,
            0,
            0});
      this.RadiusUpDown.Enter += new System.EventHandler(this.RadiusUpDown_Enter);
      this.RadiusUpDown.ValueChanged += new System.EventHandler(this.RadiusUpDown_ValueChanged);
      // 
      // label1
      // 
      this.label1.AutoSize = true;
      this.label1.Location = new System.Drawing.Point(32, 75);
      this.label1.Name = "label1";
      this.label1.Size = new System.Drawing.Size(40, 13);
      this.label1.TabIndex = 8;
      this.label1.Text = "Radius";
      // 
      // label5
      // 
      this.label5.AutoSize = true;
      this.label5.Location = new System.Drawing.Point(36, 15);
      this.label5.Name = "label5";
      this.label5.Size = new System.Drawing.Size(43, 13);
      this.label5.TabIndex = 14;
      this.label5.Text = "Amount";
      // 
      // AmountUpDown
      // 
      this.AmountUpDown.Location = new System.Drawing.Point(261, 31);
      this.AmountUpDown.Maximum = new decimal(new int[] {
            200,
            0,
            0,
            0});
      this.AmountUpDown.Name = "AmountUpDown";
      this.AmountUpDown.Size = new System.Drawing.Size(48, 20);
      this.AmountUpDown.TabIndex = 3;
      this.AmountUpDown.Value = new decimal(new int[] {
            20,
            0,
            0,
            0});
      this.AmountUpDown.Enter += new System.EventHandler(this.AmountUpDown_Enter);
      this.AmountUpDown.ValueChanged += new System.EventHandler(this.AmountUpDown_ValueChanged);
      // 
      // Amount
      // 
      this.Amount.LargeChange = 10;
      this.Amount.Location = new System.Drawing.Point(28, 31);
      this.Amount.Maximum = 200;
      this.Amount.Name = "Amount";
      this.Amount.Size = new System.Drawing.Size(227, 45);
      this.Amount.TabIndex = 12;
      this.Amount.TabStop = false;
      this.Amount.TickFrequency = 10;
      this.Amount.Value = 20;
      this.Amount.Scroll += new System.EventHandler(this.Amount_Scroll);
      // 
      // buttonReset
      // 
      this.buttonReset.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
      this.buttonReset.Location = new System.Drawing.Point(12, 205);
      this.buttonReset.Name = "buttonReset";
      this.buttonReset.Size = new System.Drawing.Size(75, 23);
      this.buttonReset.TabIndex = 19;
      this.buttonReset.Text = "Reset";
      this.buttonReset.UseVisualStyleBackColor = true;
      this.buttonReset.Click += new System.EventHandler(this.buttonReset_Click);
      // 
      // buttonReview
      // 
      this.buttonReview.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
      this.buttonReview.Location = new System.Drawing.Point(93, 205);
      this.buttonReview.Name = "buttonReview";
      this.buttonReview.Size = new System.Drawing.Size(75, 23);
      this.buttonReview.TabIndex = 44;
      this.buttonReview.TabStop = false;
      this.buttonReview.Text = "Review";
      this.buttonReview.UseVisualStyleBackColor = true;
      this.buttonReview.Click += new System.EventHandler(this.buttonReview_Click);
      this.buttonReview.MouseDown += new System.Windows.Forms.MouseEventHandler(this.buttonReview_Click);
      this.buttonReview.MouseUp += new System.Windows.Forms.MouseEventHandler(this.buttonReview_MouseUp);
      // 
      // checkBox1
      // 
      this.checkBox1.AutoSize = true;
      this.checkBox1.Checked = true;
      this.checkBox1.CheckState = System.Windows.Forms.CheckState.Checked;
      this.checkBox1.Location = new System.Drawing.Point(12, 177);
      this.checkBox1.Name = "checkBox1";
      this.checkBox1.Size = new System.Drawing.Size(80, 17);
      this.checkBox1.TabIndex = 45;
      this.checkBox1.Text = "checkBox1";
      this.checkBox1.UseVisualStyleBackColor = true;
      this.checkBox1.Visible = false;
      // 
      // label2
      // 
      this.label2.AutoSize = true;
      this.label2.Location = new System.Drawing.Point(32, 136);
      this.label2.Name = "label2";
      this.label2.Size = new System.Drawing.Size(57, 13);
      this.label2.TabIndex = 47;
      this.label2.Text = "Smoothing";
      // 
      // ProtectUpDown
      // 
      this.ProtectUpDown.Location = new System.Drawing.Point(261, 152);
      this.ProtectUpDown.Maximum = new decimal(new int[] {
            10,
            0,
            0,
            0});
      this.ProtectUpDown.Name = "ProtectUpDown";
      this.ProtectUpDown.Size = new System.Drawing.Size(48, 20);
      this.ProtectUpDown.TabIndex = 5;
      this.ProtectUpDown.Value = new decimal(new int[] {
            5,
            0,
            0,
            0});
      this.ProtectUpDown.Enter += new System.EventHandler(this.ProtectUpDown_Enter);
      this.ProtectUpDown.ValueChanged += new System.EventHandler(this.ProtectUpDown_ValueChanged);
      // 
      // Protect
      // 
      this.Protect.LargeChange = 1;
      this.Protect.Location = new System.Drawing.Point(28, 152);
      this.Protect.Name = "Protect";
      this.Protect.Size = new System.Drawing.Size(227, 45);
      this.Protect.TabIndex = 14;
      this.Protect.TabStop = false;
      this.Protect.Value = 5;
      this.Protect.Scroll += new System.EventHandler(this.Protect_Scroll);
      // 
      // EffectPluginConfigDialog
      // 
      this.AcceptButton = this.buttonOK;
      this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
      this.CancelButton = this.buttonCancel;
      this.ClientSize = new System.Drawing.Size(344, 240);
      this.Controls.Add(this.label2);
      this.Controls.Add(this.ProtectUpDown);
      this.Controls.Add(this.Protect);
      this.Controls.Add(this.checkBox1);
      this.Controls.Add(this.buttonReview);
      this.Controls.Add(this.buttonReset);
      this.Controls.Add(this.label5);
      this.Controls.Add(this.AmountUpDown);
      this.Controls.Add(this.Amount);
      this.Controls.Add(this.label1);
      this.Controls.Add(this.RadiusUpDown);
      this.Controls.Add(this.Radius);
      this.Controls.Add(this.buttonOK);
      this.Controls.Add(this.buttonCancel);
      this.Location = new System.Drawing.Point(0, 0);
      this.Name = "EffectPluginConfigDialog";
      this.Text = "Local Contrast Enhancement";
      this.Controls.SetChildIndex(this.buttonCancel, 0);
      this.Controls.SetChildIndex(this.buttonOK, 0);
      this.Controls.SetChildIndex(this.Radius, 0);
      this.Controls.SetChildIndex(this.RadiusUpDown, 0);
      this.Controls.SetChildIndex(this.label1, 0);
      this.Controls.SetChildIndex(this.Amount, 0);
      this.Controls.SetChildIndex(this.AmountUpDown, 0);
      this.Controls.SetChildIndex(this.label5, 0);
      this.Controls.SetChildIndex(this.buttonReset, 0);
      this.Controls.SetChildIndex(this.buttonReview, 0);
      this.Controls.SetChildIndex(this.checkBox1, 0);
      this.Controls.SetChildIndex(this.Protect, 0);
      this.Controls.SetChildIndex(this.ProtectUpDown, 0);
      this.Controls.SetChildIndex(this.label2, 0);
      ((System.ComponentModel.ISupportInitialize)(this.Radius)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.RadiusUpDown)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.AmountUpDown)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.Amount)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.ProtectUpDown)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.Protect)).EndInit();
      this.ResumeLayout(false);
      this.PerformLayout();

    }


    private void RadiusUpDown_Enter(object sender, EventArgs e)
    {
      // Selects the whole text on entry so that typing replaces the value.
      this.RadiusUpDown.Select(0, this.RadiusUpDown.Text.Length);
    }

    private void AmountUpDown_Enter(object sender, EventArgs e)
    {
      this.AmountUpDown.Select(0, this.AmountUpDown.Text.Length);
    }

    private void ProtectUpDown_Enter(object sender, EventArgs e)
    {
      this.ProtectUpDown.Select(0, this.ProtectUpDown.Text.Length);
    }


    protected override void OnLoad(EventArgs e)
    {
      // Gives Amount the initial focus with its text selected.
      this.AmountUpDown.Select();
      this.AmountUpDown.Select(0, this.AmountUpDown.Text.Length);
      base.OnLoad(e);
    }

    private void buttonOK_Click(object sender, System.EventArgs e)
    {
      this.DialogResult = DialogResult.OK;
      this.Close();
    }

    private void buttonCancel_Click(object sender, System.EventArgs e)
    {
      this.Close();
    }
    /// <summary>
    /// The inequality test breaks the loop between paired handlers. Setting RadiusUpDown fires its
    /// ValueChanged, which then sees equal values and does nothing, so FinishTokenUpdate runs once
    /// per user change.
    /// </summary>
    private void  Radius_Scroll(object sender, EventArgs e)
    {
      if (this.Radius.Value != this.RadiusUpDown.Value)
      {
        this.RadiusUpDown.Value = this.Radius.Value;
        this.FinishTokenUpdate();
      }
    }

    private void RadiusUpDown_ValueChanged(object sender, EventArgs e)
    {
      if (this.Radius.Value != (int)this.RadiusUpDown.Value)
      {
        this.Radius.Value = (int)this.RadiusUpDown.Value;
        this.FinishTokenUpdate();
      }
    }

    private void Amount_Scroll(object sender, EventArgs e)
    {
      if (this.Amount.Value != this.AmountUpDown.Value)
      {
        this.AmountUpDown.Value = this.Amount.Value;
        this.FinishTokenUpdate();
      }
    }

    private void AmountUpDown_ValueChanged(object sender, EventArgs e)
    {
      if (this.Amount.Value != (int) this.AmountUpDown.Value)
      {
        this.Amount.Value = (int) this.AmountUpDown.Value;
        this.FinishTokenUpdate();
      }
    }

    private void Protect_Scroll(object sender, EventArgs e)
    {
      if (this.Protect.Value != this.ProtectUpDown.Value)
      {
        this.ProtectUpDown.Value = this.Protect.Value;
        this.FinishTokenUpdate();
      }
    }

    private void  ProtectUpDown_ValueChanged(object sender, EventArgs e)
    {
      if (this.Protect.Value != this.ProtectUpDown.Value)
      {
        this.Protect.Value = (int) this.ProtectUpDown.Value;
        this.FinishTokenUpdate();
      }
    }

    /// <summary>
    /// Wired to both Click and MouseDown. Holding the button clears the flag so the preview shows
    /// the unprocessed image.
    /// </summary>
    private void buttonReview_Click(object sender, EventArgs e)
    {
      this.checkBox1.Checked = false;     
      this.FinishTokenUpdate();
    }

    /// <summary>
    /// Restores processing on release and moves focus away so the button holds no pressed state.
    /// </summary>
    private void buttonReview_MouseUp(object sender, EventArgs e)
    {
      this.checkBox1.Checked = true;
      buttonOK.Focus();
      this.FinishTokenUpdate();
    }

    private void buttonReset_Click(object sender, EventArgs e)
    {
      // Setting the numeric boxes also moves the trackbars through their ValueChanged handlers.
      AmountUpDown.Value = 20;
      RadiusUpDown.Value = 60;
      ProtectUpDown.Value = 5;
      ((EffectPluginConfigToken)this.EffectToken).Radius = 60;
      ((EffectPluginConfigToken)this.EffectToken).Amount = 20;
      ((EffectPluginConfigToken)this.EffectToken).Protect = 5;
      this.FinishTokenUpdate();
    }
  }

  public class EffectPlugin 
    : Effect
  {
    public static string StaticName
    {
      get
      {
        return "Local Contrast Enhancement";
      }
    }

    public static Bitmap StaticImage
    {
      get
      {
        // Loads the icon as an embedded resource named relative to EffectPlugin's namespace.
        return new Bitmap(typeof (EffectPlugin), "EffectPluginIcon.png");
      }
    }


    public static string StaticSubMenuName
    {
      get
      {
        return SubmenuNames.Photo;
      }
    }

    public EffectPlugin()
      : base(StaticName, StaticImage, StaticSubMenuName, EffectFlags.Configurable)
    {
      // Built once per effect instance; blurProps supplies the template from which each Render
      // call builds a fresh blur token.
      this.blurEffect = new UnfocusEffect();
      this.blurProps = this.blurEffect.CreatePropertyCollection();
    }

    private UnfocusEffect blurEffect;
    private PropertyCollection blurProps;
    /// <summary>
    /// Identity pixel op, used to copy source to destination when preview is off.
    /// </summary>
    private UnaryPixelOps.Identity Nop = new UnaryPixelOps.Identity(); 

    public override EffectConfigDialog CreateConfigDialog()
    {
      return new EffectPluginConfigDialog();
    }
 
    public override unsafe void Render(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs, Rectangle[] rois, int startIndex, int length)
    {
      EffectPluginConfigToken token = (EffectPluginConfigToken) parameters;
      PdnRegion simpleClippingRegion = this.EnvironmentParameters.GetSelection (srcArgs.Bounds);

      PropertyBasedEffectConfigToken blurToken =
        new PropertyBasedEffectConfigToken(blurProps);

      blurToken.SetPropertyValue(UnfocusEffect.PropertyNames.Radius, token.Radius);
      // Radius is the only blur property set; the others keep their defaults from blurProps.
      blurEffect.SetRenderInfo(blurToken, dstArgs, srcArgs);

      this.OnSetRenderInfo(blurToken, dstArgs, srcArgs);

      int amount = token.Amount;
      int smoothing = token.Protect;

      if (token.checkBox1 == false)
      {

        // Plain copy so the preview shows the image untouched.
        Nop.Apply(dstArgs.Surface, srcArgs.Surface, rois, startIndex, length);
      }

      else
      {

        // Writes the blurred image into the destination first. The loop below reads each
        // destination pixel as the blurred value before it overwrites that same pixel, so this
        // order is required.
        blurEffect.Render(rois, startIndex, length);
      for (int index1 = startIndex; index1 < startIndex + length; ++index1)
      {
        Rectangle rectangle = rois [index1];
        for (int y = rectangle.Top; y < rectangle.Bottom; ++y)
        {
          ColorBgra* pSrc = srcArgs.Surface.GetPointAddressUnchecked(rectangle.Left, y);
          ColorBgra* pDest = dstArgs.Surface.GetPointAddressUnchecked(rectangle.Left, y);

          for (int x = rectangle.Left; x < rectangle.Right; ++x)
          {

            ColorBgra Blur;
            // Blurred value, read before *pDest is replaced for this pixel.
            Blur = dstArgs.Surface[x, y];
            int blur_intensity;
            float fBlur;
            blur_intensity = Blur.GetIntensityByte();
            fBlur = blur_intensity;

            if (simpleClippingRegion.IsVisible(x, y))
            {


              ColorBgra Unblur;
              Unblur = srcArgs.Surface[x, y];

              byte origB;
              byte origG;
              byte origR;
              byte origA;

              origB = Unblur.B;
              origG = Unblur.G;
              origR = Unblur.R;
              origA = Unblur.A;

              float factorR;
              float factorG;
              float factorB;

              double factor;
              double outB;
              double outR;
              double outG;
              double amountRatio;
              double intensityDifference;
              double delta;


              // For example, Amount 20 gives 0.2.
              amountRatio = amount / 100f;
              int intensity;
              byte pixeldata;

              float fBO;
              intensity = Unblur.GetIntensityByte();
              fBO = intensity;
              // Positive when the pixel is brighter than its blurred surroundings. A difference of
              // exactly 1 is zeroed on the next line.
              intensityDifference = fBO - fBlur;
              if (intensityDifference == 1.0) intensityDifference = 0.0;

              double O1 = 0.0;
              // O1 sets how much effect survives at the extremes. With smoothing 2 it is
              // (5−2)*20/100 = 0.6; at 5 and above it is 0, so the extremes get no effect.
              if (smoothing < 5)
              {
                O1 = (5 - smoothing) * 20 / 100.0;
              }
              int O = 0;
              // O widens the protected band. Smoothing 8 gives O = 15, so the highlight band ends
              // at 255−15 = 240.
              if (smoothing > 5)
              {
                O = (smoothing - 5) * 5;
              }


              // Highlight weight from the brightest channel. Each (x+|x|)/2/x term acts as a step:
              // 1 when x>0 and 0 when x<0. The −0.1 offsets keep delta and range from reaching
              // zero with integer channels.
              pixeldata = Math.Max(origR, Math.Max(origG, origB));
              float top = 255 - O;
              delta = pixeldata - top - 0.1;
              double range = pixeldata + 50 - top - 0.1;
              double above = O1 * ((delta + Math.Abs(delta)) / 2) / delta;
              double outside = (-range + Math.Abs(-range)) / 2 / -range;
              double below = (-delta + Math.Abs(-delta)) / 2 / -delta;
              // With default smoothing (O=0, O1=0): a max channel of 100 gives outside=1, so
              // _out=1. A max of 230 gives range 24.9, so _out = 1−24.9/50 ≈ 0.5. A max of 255
              // gives about 0.002. Above top, _out is O1.
              double ramp = 1.0 - range / 50 * (1 - O1);
              double _out = outside + above + ramp * (1.0 - outside) * below;

              // The same shape mirrored for shadows, using the darkest channel measured against O.
              pixeldata = Math.Min(origR, Math.Min(origG, origB));
              delta = (O - pixeldata) - 0.1;
              range = O + 50 - pixeldata - 0.1;
              above = O1 * ((delta + Math.Abs(delta)) / 2) / delta;
              outside = (-range + Math.Abs(-range)) / 2 / -range;
              below = (-delta + Math.Abs(-delta)) / 2 / -delta;
              ramp = 1.0 - range / 50 * (1 - O1);
              double out_ = outside + above + ramp * (1.0 - outside) * below;

              // The /255 and *255 cancel, so factor equals difference × amountRatio × both
              // weights.
              factor = (intensityDifference / 255.0) * amountRatio * 255.0 * _out * out_;

              // Splits the change across channels in proportion to their share of intensity. For
              // example, intensity 120, blur 100, Amount 20 and both weights 1 give factor 4; an R
              // of 150 gets 4×150/120 = 5, giving 155.
              factorR = (float)origR / (float)intensity;
              factorG = (float)origG / (float)intensity;
              factorB = (float)origB / (float)intensity;

              outR = factor * factorR;
              outG = factor * factorG;
              outB = factor * factorB;
              double fnR;
              double fnG;
              double fnB;
              fnR = origR + outR;
              fnG = origG + outG;
              fnB = origB + outB;

              // Clamping keeps large Amount values from wrapping past 0 or 255.
              byte B = Utility.ClampToByte(fnB);
              byte G = Utility.ClampToByte(fnG);
              byte R = Utility.ClampToByte(fnR);

              Unblur = ColorBgra.FromBgra(B, G, R, origA);

              *pDest = Unblur;
              }
            ++pSrc;
            ++pDest;

            }
          }
        }
      }
    }
  }
}
