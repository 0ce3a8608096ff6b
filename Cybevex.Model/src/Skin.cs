/*
 * Holds a tenant's or project group's theme values and turns them into name/value pairs for a CSS
 * template. HasSkinCssSettings and HasSkinSettings decide whether a skin carries anything.
 * ToDictionary gathers every public string property by reflection and then adds logo sizes and
 * base64 logos, which the reflection pass skips.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Cybevex.Model
{
    /// <summary>
    /// Theme of a tenant or of a project group: logos, title, colours and the CSS made from them.
    /// </summary>
    [Serializable]
    public class Skin
    {
        public Guid BusinessUnitGuid { get; set; }
        public Guid ProjectGroupGuid { get; set; }
        public DateTime Published { get; set; }
        public byte[] Logo { get; set; }
        public byte[] LogoMobile { get; set; }
        public string SiteTitle { get; set; }
        public string HeaderBackgroundColor { get; set; }
        public string HeaderBackgroundContrast { get; set; }
        public string HeaderFontColor { get; set; }
        public string HeaderLinkColor { get; set; }
        public string HeaderHoverColor { get; set; }
        public string PrimaryColor { get; set; }
        public string PrimaryColorDark { get; set; }
        public string PrimaryColorLight { get; set; }
        public string PrimaryContrast { get; set; }
        public string PrimaryShadow { get; set; }
        public string SecondaryColor { get; set; }
        public string SecondaryColorDark { get; set; }
        public string SecondaryColorLight { get; set; }
        public string SecondaryContrast { get; set; }
        public string SecondaryShadow { get; set; }
        public string SecondaryLightContrastFont { get; set; }
        public string SecondaryLightShadow { get; set; }
        public string BackgroundColor { get; set; }
        public string TextLinkColor { get; set; }
        public string RequiredFieldBackground { get; set; }
        public string RequiredFieldFill { get; set; }
        public string[] CircleColors { get; set; }
        /// <summary>
        /// Null until made; an empty string marks a skin already processed.
        /// </summary>
        public string Css { get; set; }

        /// <summary>
        /// Only null counts as missing, so the empty-string marker of an already processed skin
        /// also gives true.
        /// </summary>
        public bool HasCss
        {
            get { return Css != null; }
        }

        /// <summary>
        /// True when a setting that goes into the CSS is set.
        /// </summary>
        public bool HasSkinCssSettings
        {
            get
            {
                // Only the listed base colours are checked: a skin that sets only contrast,
                // shadow, dark or light variants gives false.
                return HasBytes(Logo) || HasBytes(LogoMobile)
                    || new[] { HeaderBackgroundColor, HeaderFontColor, HeaderLinkColor, HeaderHoverColor, PrimaryColor, SecondaryColor, BackgroundColor, TextLinkColor, RequiredFieldBackground }.Any(s => !string.IsNullOrEmpty(s));
            }
        }

        /// <summary>
        /// True when anything worth storing is set.
        /// </summary>
        public bool HasSkinSettings
        {
            // An array with no entries counts as unset, just like a null one.
            get { return HasSkinCssSettings || !string.IsNullOrEmpty(SiteTitle) || (CircleColors != null && CircleColors.Length > 0); }
        }

        /// <summary>
        /// Values for the CSS template, keyed by property name; logo sizes come from getImageSize.
        /// </summary>
        public Dictionary<string, string> ToDictionary(Func<byte[], Size> getImageSize)
        {
            var values = new Dictionary<string, string>();
            // GetProperties returns every public property, so Css and SiteTitle land in the
            // dictionary too, and any string property added later joins it without further code.
            foreach (var property in GetType().GetProperties())
            {
                if (property.PropertyType == typeof(string))
                {
                    // A null string becomes "", so the template never sees a missing key for a
                    // string property.
                    values[property.Name] = (string)property.GetValue(this) ?? "";
                }
            }

            // getImageSize receives the logo as it is, null or empty included, so the delegate has
            // to handle those cases.
            Size logo = getImageSize(Logo);
            Size logoMobile = getImageSize(LogoMobile);
            // InvariantCulture keeps the numbers free of culture-specific digits or grouping: a
            // width of 1200 always becomes "1200".
            values["LogoWidth"] = logo.Width.ToString(System.Globalization.CultureInfo.InvariantCulture);
            values["LogoHeight"] = logo.Height.ToString(System.Globalization.CultureInfo.InvariantCulture);
            values["LogoMobileWidth"] = logoMobile.Width.ToString(System.Globalization.CultureInfo.InvariantCulture);
            values["LogoMobileHeight"] = logoMobile.Height.ToString(System.Globalization.CultureInfo.InvariantCulture);
            // Byte arrays are not picked up by the string pass, so logos are added here. For
            // example, bytes 01 02 03 become "AQID", and a missing logo becomes "".
            values["Logo"] = HasBytes(Logo) ? Convert.ToBase64String(Logo) : "";
            values["LogoMobile"] = HasBytes(LogoMobile) ? Convert.ToBase64String(LogoMobile) : "";
            return values;
        }

        /// <summary>
        /// Null and zero-length arrays are treated alike as no image.
        /// </summary>
        private static bool HasBytes(byte[] bytes)
        {
            return bytes != null && bytes.Length > 0;
        }
    }
}
