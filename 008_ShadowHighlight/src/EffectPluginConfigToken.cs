/*
 * Holds the settings that Render reads, as public fields with defaults, and copies them field by
 * field when the token is cloned.
 */
using PaintDotNet;
using PaintDotNet.Effects;

namespace ShadowHighlight
{
    public class EffectPluginConfigToken
        : PaintDotNet.Effects.EffectConfigToken
    {
        public int Radius;
        /// <summary>
        /// Redvalue through Deepshadow are slider values that Render mostly turns into fractions of
        /// 100; Radius goes straight to the Gaussian blur.
        /// </summary>
        public int Redvalue;
        public int Greenvalue;
        public int Bluevalue;
        public int Highlights;
        public int High_T;
        public int Shadows;
        public int Shadows_T;
        public int Slevels;
        public int Hsaturation;
        public int Ssaturation;
        public int Deepshadow;

        public int Bshadows;
        public int Bhighlights;
        public int Bsmoothing;

        public bool checkBox1;
        public bool checkBox2;


        public EffectPluginConfigToken()
        {
            // By default checkBox2 is on so the adjustment runs, Shadows 100 gives the full lift,
            // and Highlights 0 leaves the highlight factor at 1.
            Radius = 12;
            Redvalue = 100;
            Greenvalue = 100;
            Bluevalue = 100;
            Highlights = 0;
            High_T = 20;
            Shadows = 100;
            Shadows_T = 100;
            Slevels = 75;
            Hsaturation = 0;
            Ssaturation = 90;
            Deepshadow = 50;
            Bshadows = 100;
            Bhighlights = 0;
            Bsmoothing = 50;
            checkBox1 = false;
            checkBox2 = true;

        }

        /// <summary>
        /// Copies each field so a clone matches its source; any field added later must be copied
        /// here too.
        /// </summary>
        protected EffectPluginConfigToken(EffectPluginConfigToken copyMe)
            : base(copyMe)
        {
            Radius = copyMe.Radius;
            Redvalue = copyMe.Redvalue;
            Greenvalue = copyMe.Greenvalue;
            Bluevalue = copyMe.Bluevalue;
            Highlights = copyMe.Highlights;
            High_T = copyMe.High_T;
            Shadows = copyMe.Shadows;
            Shadows_T = copyMe.Shadows_T;
            Slevels = copyMe.Slevels;
            Hsaturation = copyMe.Hsaturation;
            Ssaturation = copyMe.Ssaturation;
            Deepshadow = copyMe.Deepshadow;
            Bshadows = copyMe.Bshadows;
            Bhighlights = copyMe.Bhighlights;
            Bsmoothing = copyMe.Bsmoothing;
            checkBox1 = copyMe.checkBox1;
            checkBox2 = copyMe.checkBox2;
        }

        /// <summary>
        /// Returns a separate copy made by the copy constructor; all fields are value types, so the
        /// two tokens share no state.
        /// </summary>
        public override object Clone()
        {
            return new EffectPluginConfigToken(this);
        }
    }
}
