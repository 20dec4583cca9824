/*
 * Holds the Sharpen+ settings as public fields, sets their defaults and copies them when Paint.NET
 * clones the token. Render divides most integers by 100 to get weights. Radius goes to the blur,
 * Threshold is divided by 10, and High_T and Shadows_T set positions on the 0–255 intensity scale.
 */
using PaintDotNet;
using PaintDotNet.Effects;

namespace Sharpen_
{
    public class EffectPluginConfigToken : EffectConfigToken
    {
        public int Radius;
		public int Redvalue;
		public int Greenvalue;
		public int Bluevalue;
		public int Amount;
		public int Threshold;
		public int Dark;
		public int Bright;
		public int Highlights;
		public int High_T;
		public int Shadows;
		public int Shadows_T;
		public bool checkBox1;
		
		
        /// <summary>
        /// These defaults make every weight 1, so with Threshold 0 the effect adds the full
        /// source-minus-blur difference.
        /// </summary>
        public EffectPluginConfigToken()
        {
            Radius = 1;
            Redvalue = 100;
            Greenvalue = 100;
            Bluevalue = 100;
			Amount = 100;
			Threshold = 0;
			Dark =100;
			Bright = 100;
			Highlights = 100;
			High_T = 30;
			Shadows = 100;
			Shadows_T = 50;
			checkBox1 = true;
        }

        /// <summary>
        /// Clone relies on this copying every field. A field left out here would stay at 0 in the
        /// copy.
        /// </summary>
        protected EffectPluginConfigToken(EffectPluginConfigToken copyMe)
            : base(copyMe)
        {	
            Radius = copyMe.Radius;
            Redvalue = copyMe.Redvalue;
            Greenvalue = copyMe.Greenvalue;
            Bluevalue = copyMe.Bluevalue;
			Amount = copyMe.Amount;
			Threshold = copyMe.Threshold;
			Dark = copyMe.Dark;
			Bright = copyMe.Bright;
			Highlights = copyMe.Highlights;
			High_T = copyMe.High_T;
			Shadows = copyMe.Shadows;
			Shadows_T = copyMe.Shadows_T;
			checkBox1 = copyMe.checkBox1;
        }

        // this is called when we need to clone our config token
        public override object Clone()
        {
        	
            return new EffectPluginConfigToken(this);
        }
    }
}
