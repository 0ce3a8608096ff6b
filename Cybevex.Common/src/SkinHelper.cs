/*
 * Chooses white or black as a contrasting foreground for a hex background colour. The colour is
 * parsed into channels from 0 to 1 and any alpha is blended over white. Each channel is then
 * converted to linear light, and the weighted sum gives a relative luminance that is compared with
 * a fixed threshold.
 */
using System;

namespace Cybevex.Common
{
    /// <summary>
    /// Helper methods for skin colours
    /// </summary>
    public static class SkinHelper
    {
        /// <summary>
        /// Determine if colour is dark or light
        /// </summary>
        /// <param name="hex"></param>
        /// <returns></returns>
        public static string GetContrastColour(string hex)
        {
            // Driven by WCAG https://www.w3.org/TR/WCAG20/#relativeluminancedef

            hex = hex.Replace("#", "");

            double red;
            double green;
            double blue;

            // Any length other than 6 after removing '#' is read as AARRGGBB. Shorter input makes
            // Substring throw, and non-hex digits make int.Parse throw.
            if (hex.Length == 6)
            {
                red = int.Parse(hex.Substring(0, 2), System.Globalization.NumberStyles.HexNumber) / 255D;
                green = int.Parse(hex.Substring(2, 2), System.Globalization.NumberStyles.HexNumber) / 255D;
                blue = int.Parse(hex.Substring(4, 2), System.Globalization.NumberStyles.HexNumber) / 255D;
            }
            else
            {
                // If it has alpha, mix it with white first
                var alpha = int.Parse(hex.Substring(0, 2), System.Globalization.NumberStyles.HexNumber) / 255D;
                red = int.Parse(hex.Substring(2, 2), System.Globalization.NumberStyles.HexNumber) / 255D;
                green = int.Parse(hex.Substring(4, 2), System.Globalization.NumberStyles.HexNumber) / 255D;
                blue = int.Parse(hex.Substring(6, 2), System.Globalization.NumberStyles.HexNumber) / 255D;

                if (alpha < 1)
                {
                    // This blends the colour over white; for example, alpha 0.5 with red 0 gives
                    // 0.5.
                    red = (1 - alpha) + alpha * red;
                    green = (1 - alpha) + alpha * green;
                    blue = (1 - alpha) + alpha * blue;
                }
            }

            var values = new[] { red, green, blue };

            for (int x = 0; x < values.Length; x++)
            {
                // Worked example: #808080 gives 0.502 per channel, which becomes about 0.216 after
                // linearisation. The three weights sum to 1, so the luminance is 0.216, which is
                // not below 0.179, and black is returned.
                if (values[x] <= 0.03928)
                    values[x] = values[x] / 12.92;
                else
                    values[x] = Math.Pow((values[x] + 0.055) / 1.055, 2.4);
            }

            var luminance = 0.2126 * values[0] + 0.7152 * values[1] + 0.0722 * values[2];

            if (luminance < 0.179) // Use WHITE if luminance is below this value.
            {
                return "#FFFFFF";
            }
            else
            {
                return "#000000";
            }
        }
    }
}
