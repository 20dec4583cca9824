/*
 * Holds a colour as three integer red, green and blue channels and converts it to a
 * System.Drawing.Color or to HSV. ToHsv scales the channels to 0..1 and builds an HsvColor with
 * hue in degrees and with saturation and value as truncated percentages. FromHsv goes the other
 * way by handing the work to HsvColor.ToRgb.
 */
using System;
using System.Drawing;
using System.Linq;

namespace PaintDotNet
{
    [Serializable]
    public struct RgbColor
    {
        public int Red;
        public int Green;
        public int Blue;

        public RgbColor(int R, int G, int B)
        {
            this.Red = R;
            this.Green = G;
            this.Blue = B;
        }

        public static RgbColor FromHsv(HsvColor hsv)
        {
            return hsv.ToRgb();
        }

        /// <summary>
        /// Each channel must be within 0..255 here, because Color.FromArgb throws ArgumentException
        /// otherwise, and nothing in the struct clamps the fields.
        /// </summary>
        public Color ToColor()
        {
            return Color.FromArgb(this.Red, this.Green, this.Blue);
        }

        public HsvColor ToHsv()
        {
            double hue;
            double saturation;

            // Dividing by 255.0 makes this floating-point division, so each channel becomes 0..1
            // and value ends up as the largest of them.
            double red = this.Red / 255.0;
            double green = this.Green / 255.0;
            double blue = this.Blue / 255.0;
            double min = Math.Min(Math.Min(red, green), blue); // Min. value of RGB
            double max = Math.Max(Math.Max(red, green), blue); // Max. value of RGB
            double dif = max - min; // Delta RGB value 
            double value = max;

            // Black (max 0) would divide by zero in dif / max, and gray (dif 0) would divide by
            // zero in the hue steps. Both get hue and saturation 0, so (128,128,128) gives (0, 0,
            // 50).
            if (max == 0 || dif == 0) // If gray
            {
                saturation = 0;
                hue = 0;
            }
            else
            {
                saturation = dif / max;

                // Hue first lands within one unit of the strongest channel, offset by 2 for green
                // and 4 for blue, so each unit is a sixth of the wheel.
                if (red == max)
                {
                    hue = (green - blue) / dif;
                }
                else if (green == max)
                {
                    hue = 2.0 + (blue - red) / dif;
                }
                else
                {
                    hue = 4.0 + (red - green) / dif;
                }
            }

            hue = hue * 60;
            // Only the red branch can go negative. For example, (255, 0, 128) gives -0.502 * 60 =
            // -30.1, which wraps to 329.9 and is truncated to 329 by the int cast below.
            if (hue < 0)
            {
                hue = hue + 360;
            }

            // Math is done, return result
            return new HsvColor((int)hue, (int)(saturation * 100), (int)(value * 100));
        }

        public override string ToString()
        {
            return string.Format("({0}, {1}, {2})", this.Red, this.Green, this.Blue);
        }
    }
}
