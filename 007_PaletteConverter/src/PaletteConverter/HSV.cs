/*
 * Holds a colour as a hue in whole degrees, with saturation and value as fractions from 0 to 1.
 * The RGB property converts to and from System.Drawing.Color. The default constructor gives hue 0
 * with full saturation and value, which is pure red.
 */
using System;

namespace PaletteConverter
{
    public class HSV
    {
        public int gHue;
        /// <summary>
        /// saturation=(Max(R,G,B)-Min(R,G,B))/Max(R,G,B)
        /// </summary>
        public double gSaturation;
        /// <summary>
        /// AKA Value, brightness=Max(R,G,B)
        /// </summary>
        public double gValue;

        public HSV()
        {
            gHue = 0;
            gSaturation = 1;
            gValue = 1;
        }

        public HSV(int h, double s, double v)
        {
            gHue = h;
            gSaturation = s;
            gValue = v;
        }

        public HSV(System.Drawing.Color rgb)
        {
            RGB = rgb;
        }

        public System.Drawing.Color RGB
        {
            get
            {
                double hh = gHue;
                hh /= 60;
                // The integer part of hue / 60 picks one of six sectors, and ff is the position
                // within that sector.
                double i = Math.Floor(hh);
                double ff = hh - i;
                double val = gValue * 255;
                // m is the lowest channel, n falls and k rises across the sector. For hue 90 with
                // s = v = 1: i = 1, ff = 0.5, m = 0, n = k = 127, so case 1 gives (127, 255, 0).
                int m = (int)(val * (1 - gSaturation));
                int n = (int)(val * (1 - (ff * gSaturation)));
                int k = (int)(val * (1 - ((1 - ff) * gSaturation)));
                int tval = (int)(val);
                switch ((int)i)
                {
                    // Sector 0, plus any hue outside 0..359, lands here. At 360, ff is 0, so k
                    // equals m and the result is still red.
                    default:
                        return System.Drawing.Color.FromArgb(tval, k, m);
                    case 1:
                        return System.Drawing.Color.FromArgb(n, tval, m);
                    case 2:
                        return System.Drawing.Color.FromArgb(m, tval, k);
                    case 3:
                        return System.Drawing.Color.FromArgb(m, n, tval);
                    case 4:
                        return System.Drawing.Color.FromArgb(k, m, tval);
                    case 5:
                        return System.Drawing.Color.FromArgb(tval, m, n);
                }
            }
            set
            {
                int max = Math.Max(value.R, Math.Max(value.G, value.B));
                int min = Math.Min(value.R, Math.Min(value.G, value.B));

                double minN = min / 255.0;
                double maxN = max / 255.0;

                gValue = max / 255.0;
                // Black leaves saturation at 0, which avoids dividing by a zero maximum.
                if (max == 0)
                {
                    gSaturation = 0;
                }
                else
                {
                    // This equals (max - min) / max. Hue comes from Color.GetHue and is truncated,
                    // so 329.9 becomes 329.
                    gSaturation = 1 - (minN / maxN);
                }
                
                gHue = (int)value.GetHue();
            }
        }
    }
}
