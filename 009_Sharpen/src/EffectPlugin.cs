/*
 * Implements a Paint.NET sharpening effect. It first renders a Gaussian blur of the source into
 * the destination surface. It then reads each blurred pixel back and adds a weighted multiple of
 * the source-minus-blur intensity difference to the source color. The settings token supplies the
 * blur radius and the weights that scale that difference: threshold, amount, separate bright and
 * dark strengths, highlight and shadow fades, and per-channel weights. Only pixels inside the
 * selection are rewritten, and when the enable checkbox is off the source is copied unchanged.
 */
using System;
using PaintDotNet;
using PaintDotNet.Effects;
using PaintDotNet.PropertySystem;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace Sharpen_
{
	public class EffectPlugin : Effect
	{
	    public static string StaticName
		{
			get
			{
				return "Sharpen+";
			}
        }
		
        /// <summary>
        /// Loads the icon from an embedded resource, creating a new Bitmap on each access.
        /// </summary>
        public static Bitmap StaticImage
		{
			get
			{
				return new Bitmap(typeof(EffectPlugin), "EffectPluginIcon.png"); 
			}
		}
	
		// This is typically a submenu name under Menu -> Effects
        public static string StaticSubMenuName
		{
			get
			{
				return SubmenuNames.Photo;
			}
		}
		
		/// <summary>
		/// The blur effect and its property collection are created once here. Each Render builds a
		/// fresh token from that collection to pass the current radius.
		/// </summary>
		public EffectPlugin()
            : base(StaticName, StaticImage, StaticSubMenuName, EffectFlags.Configurable)
        {
        	blurEffect = new GaussianBlurEffect(); 
			blurProps = blurEffect.CreatePropertyCollection();
        }

        // called by Paint.NET to build the configuration dialog for this effect
		public override EffectConfigDialog CreateConfigDialog()
        {
            return new EffectPluginConfigDialog();
        }
		
		/// <summary>
		/// Identity pixel operation, used to copy source to destination unchanged when the effect
		/// is disabled.
		/// </summary>
		UnaryPixelOps.Identity Nop = new UnaryPixelOps.Identity();
		
		
		private GaussianBlurEffect blurEffect;
		private PropertyCollection blurProps;
		
        public override unsafe void Render(EffectConfigToken parameters, RenderArgs dstArgs, RenderArgs srcArgs, Rectangle[] rois, int startIndex, int length)
        {
        	EffectPluginConfigToken token = (EffectPluginConfigToken)parameters;
        	
        	PdnRegion selection = EnvironmentParameters.GetSelection(srcArgs.Bounds);
			
			int radius = token.Radius;
            
			PropertyBasedEffectConfigToken blurParameters = new PropertyBasedEffectConfigToken(blurProps);
			
			blurParameters.SetPropertyValue(GaussianBlurEffect.PropertyNames.Radius, radius);
			
			blurEffect.SetRenderInfo(blurParameters, dstArgs, srcArgs);
			
			base.OnSetRenderInfo(blurParameters, dstArgs, srcArgs);
			
			int red = token.Redvalue;
			int green = token.Greenvalue;
			int blue = token.Bluevalue;
			int amount = token.Amount;
			int tre = token.Threshold;
			int dark = token.Dark;
			int bright = token.Bright;
			int high = token.Highlights;
			int ht = token.High_T;
			int sh = token.Shadows;
			int st = token.Shadows_T;
			
			float o = 1;	
				
			bool enabled = token.checkBox1;	
			if (!enabled) {
            	Nop.Apply(dstArgs.Surface, srcArgs.Surface, rois, startIndex, length);
			    return;
			}
			
			// Writes the blurred source into dst for these rois. The loop below depends on this,
			// because it reads the blurred pixel from dst before overwriting it.
			blurEffect.Render(rois, startIndex, length);	

            for (int ri = startIndex; ri < startIndex + length; ++ri)
            {
                Rectangle rect = rois[ri];

                for (int y = rect.Top; y < rect.Bottom; ++y)
                {
                    ColorBgra* srcptr = srcArgs.Surface.GetPointAddressUnchecked(rect.Left, y);
                    ColorBgra* dstptr = dstArgs.Surface.GetPointAddressUnchecked(rect.Left, y);
					
                    for (int x = rect.Left; x < rect.Right; ++x)
                    {
						ColorBgra A, B;
						byte R1, G1, B1, R2, G2, B2, Alpha;
						float BriHold, Blur_Bri, I, II; 
						float Percent, tre_hold, Dark, Bright;
						float High1, High2, High3, HighHold;
						float Shad1, Shad2, Shad3;
						
						Blur_Bri = 1;
						
						A = dstArgs.Surface[x, y];

						R2 = A.R;
						G2 = A.G;
						B2 = A.B;
						// Intensity of the blurred pixel, scaled to the 0–255 range.
						II = (float)(A.GetIntensity() * 255.0);
						
						
						if (selection.IsVisible(x, y))
						{
							B = srcArgs.Surface[x, y];
							
							R1 = B.R;
							G1 = B.G;
							B1 = B.B;
							Alpha = B.A;
						
							// Per-channel weights. With all three at 100, Rw+Gw+Bw = (R2+G2+B2)/m
							// = 3, so Averg is 1 and color weighting has no effect.
							float r = red/100f;
							float g = green/100f;
							float b = blue/100f;
							float m = (R2 + G2 + B2)/3f;
							float Rw = R2*r/m;
							float Gw = G2*g/m;
							float Bw = B2*b/m;
							float Averg = (Rw+Gw+Bw)/3 ;
							
							Percent =  amount/100f; 
							tre_hold = tre;
							// Threshold is stored in tenths, so a setting of 5 becomes 0.5
							// intensity levels.
							tre_hold /= 10;
							Dark = dark/100f;
							Bright = bright/100f;
							HighHold = high/100f;
							Shad1 = sh/100f;
							
							
							BriHold =  (float)(B.GetIntensity() * 255.0);
							// Detail signal: source intensity minus blurred intensity, positive
							// where the pixel is brighter than its surroundings.
							Blur_Bri = BriHold - II; 
							if (Blur_Bri == 1)
								Blur_Bri = 0;
								
							if (tre_hold == 0)
								o = 0; 
							
							// Expressions of the form (h + |h|)/2/h are branch-free steps: 1 when
							// h > 0 and 0 when h < 0. Here n5 is 1 when |Blur_Bri| exceeds
							// threshold + o and ramps linearly from the threshold. For example,
							// threshold 0.5 gives n5 = 1 for |Blur_Bri| = 2 and about 0.5 for
							// |Blur_Bri| = 1.
							float n1 = Math.Abs(Blur_Bri) - o - tre_hold - 0.001f;
				
							float n2 = (n1 + Math.Abs(n1))/2/n1;
					
							float n3 = (Math.Abs(Blur_Bri) - tre_hold)/(o - 0.001f); 
				
							float n4 = (Math.Abs(n3) + n3)/2;
				
							float n5 = n2 + n4*(1 - n2);
							
							float Hi1 = Blur_Bri - 0.001f;
							float Hi2 =  -Blur_Bri + 0.001f;
							
							// Bri1 is Bright when the difference is positive and Bri2 is Dark when
							// it is negative, so brightening and darkening edges get separate
							// strengths.
							float Bri1 = Bright*((Hi1 + Math.Abs(Hi1))/2)/Hi1;
							float Bri2 = Dark*((Hi2 + Math.Abs(Hi2))/2)/Hi2;
							
							float Bright_Dark = Bri1 + Bri2;
							
							// Highlight fade: Hi4 is 1 for blurred intensity below hmax2 - 50,
							// Highlights/100 above hmax2, and linear between. For example, High_T
							// 30 gives hmax2 225, and at II 200 with Highlights 0, HighW = 1 -
							// 25/50 = 0.5.
							float hmax2 = (255 - ht);
							
							High1 = II - hmax2 - 0.001f;
							High2 = II + 50 - hmax2 - 0.001f;
							High3 = HighHold*((High1 + Math.Abs(High1))/2)/High1;
							
							
							float HI2 = (-High2 + Math.Abs(-High2))/2/ -High2;
							float HI3 = (-High1 + Math.Abs(-High1))/2/ -High1;
							
							float Hix1 = 1 - HI2;
							float HighW = 1 - High2/50*(1 - HighHold);
							float Hi3 = HighW*Hix1*HI3;
							float Hi4 = HI2 + High3 + Hi3;
							
							// The shadow fade mirrors the highlight one: Shd3 is Shadows/100 below
							// Shadows_T, 1 above Shadows_T + 50, and linear between.
							Shad2 = st - II - 0.001f;
							Shad3 = st + 50 - II - 0.001f;
							
							float Shad4 = Shad1*((Shad2 + Math.Abs(Shad2))/2)/Shad2;
							
							float SHD2 = (-Shad3 + Math.Abs(-Shad3))/2/ -Shad3;
							
							float SHD3 = (-Shad2 + Math.Abs(-Shad2))/2/ -Shad2;
							
							float SHDR1 = 1 - SHD2;
							

							float Shd1 = 1 - Shad3/50*(1 - Shad1);
							
							float Shd2 = Shd1*SHDR1*SHD3;
							
							float Shd3 = SHD2 + Shad4 + Shd2;
			
							// The /255 and *255 cancel, so the change is Blur_Bri times every
							// weight. With default settings it equals Blur_Bri for any difference
							// beyond 0.001.
							float MSG = Blur_Bri*n5/255*Percent*255*Bright_Dark*Hi4*Shd3*Averg;

							// The change is split across channels in proportion to each source
							// channel over source intensity, so each channel of a gray pixel moves
							// by MSG.
							float wr = R1/BriHold;
							float wg = G1/BriHold;
							float wb = B1/BriHold;
							float mr = MSG*wr;
							float mg = MSG*wg;
							float mb = MSG*wb;
							float OUT1 = mr + R1;
							float OUT2 = mg + G1;
							float OUT3 = mb + B1;

							
							R1 = Utility.ClampToByte(OUT1);
							G1 = Utility.ClampToByte(OUT2);
							B1 = Utility.ClampToByte(OUT3);
							
			  				B = ColorBgra.FromBgra(B1, G1, R1, Alpha);
			  				*dstptr = B;
		  				}
		  				// Both pointers advance for every x, selected or not, so dstptr stays at
		  				// column x.
		  				srcptr++;
		  				dstptr++;
                     }
				}
            }
        }
    }
}
