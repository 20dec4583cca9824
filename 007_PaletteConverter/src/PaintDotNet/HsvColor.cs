using System;

namespace PaintDotNet
{
    /// <summary>
    /// A colour as the picker shows it: hue in degrees 0..359, saturation and value in percent.
    /// </summary>
    [Serializable]
    public struct HsvColor
    {
        public int Hue;
        public int Saturation;
        public int Value;

        public HsvColor(int hue, int saturation, int value)
        {
            this.Hue = hue;
            this.Saturation = saturation;
            this.Value = value;
        }

        /// <summary>
        /// The hue's 60-degree sector picks which channel is at the value and which is lowest;
        /// channels are rounded to the nearest level.
        /// </summary>
        public RgbColor ToRgb()
        {
            double v = this.Value / 100.0;
            double s = this.Saturation / 100.0;
            double h = ((this.Hue % 360) + 360) % 360 / 60.0;
            int sector = (int)Math.Floor(h);
            double f = h - sector;
            int max = (int)Math.Round(v * 255);
            int min = (int)Math.Round(v * (1 - s) * 255);
            int falling = (int)Math.Round(v * (1 - s * f) * 255);
            int rising = (int)Math.Round(v * (1 - s * (1 - f)) * 255);
            switch (sector)
            {
                case 0: return new RgbColor(max, rising, min);
                case 1: return new RgbColor(falling, max, min);
                case 2: return new RgbColor(min, max, rising);
                case 3: return new RgbColor(min, falling, max);
                case 4: return new RgbColor(rising, min, max);
                default: return new RgbColor(max, min, falling);
            }
        }
    }
}
