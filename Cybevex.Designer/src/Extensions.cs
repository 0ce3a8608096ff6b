using System;
using System.Linq;
using Microsoft.VisualBasic;
using System.Drawing;
using System.Runtime.CompilerServices;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
namespace Cybevex.Designer
{
    public static class Extensions
    {

        // Convert from the Word.WdColor type into a System.Drawing.Color
        // type
        public static System.Drawing.Color ToColor(this WdColor originalColour, Document doc)
        {
            // Automatic is checked before any byte decoding because its top byte would otherwise
            // go to the default branch and return White.
            if (originalColour == WdColor.wdColorAutomatic)
            {
                return System.Drawing.Color.Black;
            }
            else
            {
                // Convert the Word colour to a long which has 4 bytes which
                // represent ABGR
                long colourToTest = System.Convert.ToInt32(originalColour);
                int red, blue, green;
                ColourDetails colourDetails = QueryColour(colourToTest, doc);

                // The type comes from the top byte of the colour value. ThemeLow and ThemeHigh
                // take their RGB from the document theme rather than from the value itself.
                switch (colourDetails.ColourType)
                {
                    case ColourType.ColourTypeRGB:

                        // Get the byte representing R from the right
                        red = (int)(colourToTest & 0xFF);

                        // Get the byte representing G from the middle
                        green = (int)((colourToTest & 0xFF00) >> 8);

                        // Get the byte representing B from the left
                        blue = (int)((colourToTest & 0xFF0000) >> 16);
                        return Color.FromArgb(255, red, green, blue);

                    // System colours keep their index in the low bytes with 0x80 in the top byte,
                    // which FromOle resolves to the current system colour.
                    case ColourType.ColourTypeSystem:

                        // Use OLE translator to get R,G,B values for 
                        // system predefined colors
                        return ColorTranslator.FromOle((int)colourToTest);

                    case ColourType.ColourTypeThemeLow:
                    case ColourType.ColourTypeThemeHigh:

                        // Get the byte representing R from the right
                        red = (int)(colourDetails.RGB & 0xFF);

                        // Get the byte representing G from the middle
                        green = (int)((colourDetails.RGB & 0xFF00) >> 8);

                        // Get the byte representing B from the left
                        blue = (int)((colourDetails.RGB & 0xFF0000) >> 16);
                        return Color.FromArgb(255, red, green, blue);

                    default:
                        return Color.White;
                }
            }
        }

        private struct ColourDetails
        {
            public ColourType ColourType;
            public WdThemeColorIndex ThemeColorIndex;
            public double TintAndShade;
            public long RGB;
        }

        private struct HSL
        {
            public double H;
            public double S;
            public double L;
        }

        private enum ColourType
        {
            ColourTypeRGB = 0,
            ColourTypeAutomatic = 0xFF,
            ColourTypeSystem = 0x80,
            ColourTypeThemeLow = 208,
            ColourTypeThemeHigh = 223
        }

        // Returns a struct containing the details of the input colour
        // The input colour is the value of Word.WdColor converted to long
        private static ColourDetails QueryColour(
            long ColourToTest, Document doc)
        {
            ColourDetails colourDetails = new ColourDetails();
            string colourToTestHex = null;
            byte colourTypeByte = 0;
            // Padding to at least 8 hex digits and keeping the rightmost 8 makes the first two
            // digits always the top byte. A negative value, whose hex form is 16 digits, is cut to
            // its low 32 bits the same way.
            colourToTestHex = Strings.Right(new string('0', 7) +
                    Conversion.Hex(ColourToTest), 8);
            colourTypeByte = System.Convert.ToByte(Strings.Left(
                    colourToTestHex, 2), 16);

            switch ((ColourType)colourTypeByte)
            {
                case ColourType.ColourTypeRGB:
                    colourDetails.ColourType = ColourType.ColourTypeRGB;
                    break;
                case ColourType.ColourTypeAutomatic:
                    colourDetails.ColourType = ColourType.ColourTypeAutomatic;
                    break;
                case ColourType.ColourTypeSystem:
                    colourDetails.ColourType = ColourType.ColourTypeSystem;
                    break;
                default:
                    // Every type byte from 0xD0 to 0xDF is a theme colour. Any other unrecognised
                    // byte is stored as its raw type and ends up as White in ToColor.
                    if (((colourTypeByte >= 0xD0)) & ((colourTypeByte <= 0xDF)))
                    {
                        colourDetails = QueryThemeColor(colourTypeByte,
                                colourToTestHex, doc);
                    }
                    else
                    {
                        colourDetails.ColourType = (ColourType)colourTypeByte;
                    }
                    break;
            }
            return colourDetails;
        }

        // Returns a struct containing the details of the input theme colour
        // The input colour is the value of Word.WdColor converted to long
        private static ColourDetails QueryThemeColor(byte colourTypeByte,
            string colourToTestHex, Document doc)
        {
            ColourDetails colourDetails = new ColourDetails();
            byte tintAndShadeByte = 0;
            byte colourIndexByte = 0;

            tintAndShadeByte = System.Convert.ToByte(Strings.Mid(
                    colourToTestHex, 7, 2), 16);
            colourIndexByte = System.Convert.ToByte(Strings.Mid(
                    colourToTestHex, 5, 2), 16);

            // The high nibble of the type byte selects the theme category and the low nibble is
            // the theme index. For example, 0xD4 gives type 0xD0 (ThemeLow) and index 4.
            colourDetails.ColourType = (ColourType)(colourTypeByte & 0xF0);
            colourDetails.ThemeColorIndex = (WdThemeColorIndex)(colourTypeByte & 0xF);

            // The TintAndShade argument can be any value between -1.0 (darker)
            // and 1.0 (lighter)
            if (colourIndexByte != 0xFF)
            {
                // A darker shade is stored in the second-lowest byte as 255 plus (shade × 255).
                // For example, 0x80 (128) gives -1 + 128/255 ≈ -0.498, which rounds to -0.5. If
                // both bytes are 0xFF, TintAndShade stays 0 and the base theme colour is used
                // unchanged.
                colourDetails.TintAndShade = Math.Round(-1 + colourIndexByte / (double)255,
                        2, MidpointRounding.AwayFromZero);
            }
            if (tintAndShadeByte != 0xFF)
            {
                // A lighter tint is stored in the lowest byte as 255 minus (tint × 255). For
                // example, 0xBF (191) gives 1 - 191/255 = 0.25. Because this runs after the darker
                // branch, it wins when both bytes are set.
                colourDetails.TintAndShade = Math.Round(1 - tintAndShadeByte / (double)255,
                        2, MidpointRounding.AwayFromZero);
            }

            colourDetails.RGB = GetRGB(colourDetails.ThemeColorIndex,
                colourDetails.TintAndShade, doc);

            return colourDetails;
        }

        // Returns long containing RGB value
        private static long GetRGB(WdThemeColorIndex themeColorIndex,
                double tintAndShade, Document doc)
        {
            // Take a theme color index and work out the default RGB value
            // then apply any tint applied
            MsoThemeColorSchemeIndex colorSchemeIndex = 0;
            HSL RGBAsHSL = new HSL();
            colorSchemeIndex = ThemeColorSchemeIndex(themeColorIndex);
            // The scheme colour's RGB has red in the lowest byte, the same layout RGBtoHSL
            // expects.
            RGBAsHSL = RGBtoHSL(doc.DocumentTheme.ThemeColorScheme.Colors(
                    colorSchemeIndex).RGB);

            // Negative Tint And Shade means more Darker, so use Luminence
            // Positive Tint And Shade means more Lighter, so use Luminence 
            if (tintAndShade < 0)
            {
                // This scales lightness toward 0. For example, L = 0.6 with t = -0.5 gives 0.3.
                RGBAsHSL.L = RGBAsHSL.L * (1 + tintAndShade);
            }
            else
            {
                // This equals L × (1 - t) + t, which moves lightness toward 1. For example, L =
                // 0.4 with t = 0.25 gives 0.3 + 0.25 = 0.55.
                RGBAsHSL.L = RGBAsHSL.L * (1 - tintAndShade) +
                        (1 - (1 - tintAndShade));
            }

            return HSLtoRGB(RGBAsHSL);
        }

        /// <summary>
        /// Background and Text entries map onto the same Light and Dark scheme slots as MainLight
        /// and MainDark. Any index not listed falls through as 0.
        /// </summary>
        private static MsoThemeColorSchemeIndex ThemeColorSchemeIndex(
            WdThemeColorIndex ThemeColorIndex)
        {
            MsoThemeColorSchemeIndex colorSchemeIndex = 0;
            switch (ThemeColorIndex)
            {
                case WdThemeColorIndex.wdThemeColorMainDark1:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeDark1;
                    break;
                case WdThemeColorIndex.wdThemeColorMainLight1:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeLight1;
                    break;
                case WdThemeColorIndex.wdThemeColorMainDark2:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeDark2;
                    break;
                case WdThemeColorIndex.wdThemeColorMainLight2:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeLight2;
                    break;
                case WdThemeColorIndex.wdThemeColorAccent1:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeAccent1;
                    break;
                case WdThemeColorIndex.wdThemeColorAccent2:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeAccent2;
                    break;
                case WdThemeColorIndex.wdThemeColorAccent3:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeAccent3;
                    break;
                case WdThemeColorIndex.wdThemeColorAccent4:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeAccent4;
                    break;
                case WdThemeColorIndex.wdThemeColorAccent5:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeAccent5;
                    break;
                case WdThemeColorIndex.wdThemeColorAccent6:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeAccent6;
                    break;
                case WdThemeColorIndex.wdThemeColorHyperlink:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeHyperlink;
                    break;
                case WdThemeColorIndex.wdThemeColorHyperlinkFollowed:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeFollowedHyperlink;
                    break;
                case WdThemeColorIndex.wdThemeColorBackground1:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeLight1;
                    break;
                case WdThemeColorIndex.wdThemeColorText1:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeDark1;
                    break;
                case WdThemeColorIndex.wdThemeColorBackground2:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeLight2;
                    break;
                case WdThemeColorIndex.wdThemeColorText2:
                    colorSchemeIndex = MsoThemeColorSchemeIndex.msoThemeDark2;
                    break;
            }

            return colorSchemeIndex;
        }

        private static HSL RGBtoHSL(long RGB)
        {
            HSL RGBAsHSL = new HSL();

            // Get the byte representing R from the right
            int red = (int)(RGB & 0xFF);

            // Get the byte representing G from the middle
            int green = (int)((RGB & 0xFF00) >> 8);

            // Get the byte representing B from the left
            int blue = (int)((RGB & 0xFF0000) >> 16);

            // Use GetHue(), GetSaturation() and GetBrightness() methods
            // to convert to H,S,L respectively
            System.Drawing.Color ColorAsRGB = System.Drawing.Color.FromArgb(
                    red, green, blue);
            // GetHue returns degrees from 0 to 360. Dividing by 360 puts hue in the 0 to 1 range
            // that HSLtoRGB and H2C work in.
            RGBAsHSL.H = ColorAsRGB.GetHue() / 360.0;
            RGBAsHSL.S = ColorAsRGB.GetSaturation();
            // GetBrightness returns HSL lightness from 0 to 1, which is what the tint and shade
            // arithmetic in GetRGB adjusts.
            RGBAsHSL.L = ColorAsRGB.GetBrightness();
            return RGBAsHSL;
        }

        private static long HSLtoRGB(HSL HSL)
        {
            // Convert from HSL to RGB using this method
            // http://www.w3.org/TR/2003/WD-css3-color-20030219/
            // Color values range from 0 to 1

            double red = 0;
            double green = 0;
            double blue = 0;

            double lower = 0;
            double upper = 0;

            // With zero saturation the colour is a grey, so all three channels equal the
            // lightness.
            if (HSL.S == 0)
            {
                red = HSL.L;
                green = HSL.L;
                blue = HSL.L;
            }
            else
            {
                if (HSL.L < 0.5)
                {
                    upper = HSL.L * (1 + HSL.S);
                }
                else
                {
                    upper = (HSL.L + HSL.S) - (HSL.L * HSL.S);
                }

                // Upper and lower are the largest and smallest channel values for this lightness
                // and saturation. H2C interpolates between them.
                lower = 2 * HSL.L - upper;

                // Red is sampled one third of a turn ahead of green and blue one third behind.
                // Each is wrapped so the hue passed to H2C stays within 0 to 1.
                red = H2C(upper, lower,
                        HSL.H > 2.0 / 3.0 ? HSL.H - 2.0 / 3.0 : HSL.H + 1.0 / 3.0);
                green = H2C(upper, lower, HSL.H);
                blue = H2C(upper, lower,
                        HSL.H < 1.0 / 3.0 ? HSL.H + 2.0 / 3.0 : HSL.H - 1.0 / 3.0);
            }

            // Change range to match Word VBA
            // Word VBA uses an unsigned long for RGB: 255 = 0xFF + 0x00 + 0x00
            // Red is the the least significant byte 
            return System.Convert.ToInt64((((int)Math.Round(blue * 255.0,
                    MidpointRounding.AwayFromZero)) << 16) +
                    (((int)Math.Round(green * 255.0, MidpointRounding.AwayFromZero))
                    << 8) + ((int)Math.Round(red * 255,
                    MidpointRounding.AwayFromZero)));
        }

        /// <summary>
        /// X is the upper value, Y the lower and HC the hue in the 0 to 1 range. The channel rises
        /// from Y to X over the first sixth, holds at X, then falls back to Y.
        /// </summary>
        private static double H2C(double X, double Y, double HC)
        {
            // Helper method for HSLtoRGB
            if (HC < 1.0 / 6.0)
            {
                return Y + (X - Y) * 6.0 * (HC);
            }
            else if (HC < 1.0 / 2.0)
            {
                return X;
            }
            else if (HC < 2.0 / 3.0)
            {
                return Y + (X - Y) * ((2.0 / 3.0) - HC) * 6.0;
            }
            else
            {
                return Y;
            }
        }
    }

}
