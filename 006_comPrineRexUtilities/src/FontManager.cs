/*
 * Builds System.Drawing fonts in the generic sans-serif family, either at an explicit size or from
 * a named size tier mapped to a fixed point size. GetFont(FontSize) and GetBoldFont both route to
 * GetFont(FontSize, FontStyle), so the tier-to-size table lives in one place.
 */
using System.Drawing;

namespace com.PrineRex.Utilities
{
    public static class FontManager
    {

        /// <summary>
        /// The size is used directly as a point size; no tier mapping applies here.
        /// </summary>
        public static Font GetSpecializedFont(int size, FontStyle style)
        {
            return new Font(FontFamily.GenericSansSerif, size, style);
        }

        /// <summary>
        /// The numeric values do not follow size order, since Large is 0 and Micro is 8, so compare
        /// tiers by name and not by value. Size3 and Size4 share the values of Small and Regular.
        /// </summary>
        public enum FontSize : int
        {
            Large = 0,
            Regular,
            XSmall,
            Small,
            Tiny,
            XLarge,
            XXLarge,
            XXXLarge,
            Micro,
            Size3 = Small, Size4 = Regular
        }


        public static Font GetFont(FontSize sz)
        {
            return GetFont(sz, FontStyle.Regular);
        }
        /// <summary>
        /// Each tier maps to a point size: XXXLarge 16, XXLarge 14, XLarge 11, Large 10, Regular 9,
        /// Small 8, XSmall 7, and Tiny and Micro both 6. The ifs test distinct values, so at most
        /// one matches; a number outside the enum leaves f null and null is returned.
        /// </summary>
        public static Font GetFont(FontSize sz, FontStyle style)
        {
            Font f = null;
            if (sz == FontSize.XXXLarge)
            {
                f = new System.Drawing.Font( FontFamily.GenericSansSerif, 16.0F, style);
            }
            if (sz == FontSize.XXLarge)
            {
                f = new System.Drawing.Font(FontFamily.GenericSansSerif, 14.0F, style);
            }
            if (sz == FontSize.XLarge)
            {
                f = new System.Drawing.Font(FontFamily.GenericSansSerif, 11.0F, style);
            }
            if (sz == FontSize.Large)
            {
                f = new System.Drawing.Font(FontFamily.GenericSansSerif, 10.0F, style);
            }
            if (sz == FontSize.Small)
            {
                f = new System.Drawing.Font(FontFamily.GenericSansSerif, 8.0F, style);
            }
            if (sz == FontSize.XSmall)
            {
                f = new System.Drawing.Font(FontFamily.GenericSansSerif, 7.0F, style);
            }
            if (sz == FontSize.Tiny)
            {
                f = new System.Drawing.Font(FontFamily.GenericSansSerif, 6.0F, style);
            }
            if (sz == FontSize.Regular)
            {
                f = new System.Drawing.Font(FontFamily.GenericSansSerif, 9.0F, style);
            }
            if (sz == FontSize.Micro)
            {
                f = new System.Drawing.Font(FontFamily.GenericSansSerif, 6.0F, style);
            }
            return f;                    
        }

        public static Font GetBoldFont(FontSize sz)
        {
           return GetFont(sz, FontStyle.Bold);
        }

    }
}
