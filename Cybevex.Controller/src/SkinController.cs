/*
 * Converts a skin of logos, header colours, colour scheme and circle colours between a Skin object
 * and its "Skin" XML form, and produces CSS for it from a template. Tenant skins are read through
 * GlobalOptionsController and written back through it as XML. Project group skins are read from
 * the database and held in the process-wide memory cache for an hour. On load, CreateSkin parses
 * the XML and derives the darker, lighter, shadow and contrast shades from the base colours.
 * GenerateCss then fills the template from the finished skin, so it must run after CreateSkin.
 */
namespace Cybevex.Controller
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.IO;
    using System.Linq;
    using System.Runtime.Caching;
    using System.Xml.Linq;
    using FormatWith;
    using Cybevex.Common;
    using Cybevex.Dal;
    using DataService = Cybevex.Dal.DataService;
    using Cybevex.Model;
    using Size = Cybevex.Model.Size;

    /// <summary>
    /// SkinController Class.
    /// </summary>
    public class SkinController
    {
        #region Members
        /// <summary>
        /// MemoryCache.Default is shared by the whole process. Entries are keyed by project group
        /// GUID plus "ProjectSkin".
        /// </summary>
        private static readonly ObjectCache m_Cache = MemoryCache.Default;
        #endregion

        /// <summary>
        /// Updates the tenant skin.
        /// </summary>
        /// <param name="skin">The skin.</param>
        public static void UpdateTenantSkin(Skin skin)
        {
            // Published is stamped before serialising, so the stored attribute carries the save
            // time.
            skin.Published = DateTime.UtcNow;
            GlobalOptionsController.UpdateSkin(GetXDocSkin(skin), skin.BusinessUnitGuid);
        }

        /// <summary>
        /// Converts the skin to an XML Doc
        /// </summary>
        /// <param name="skin">The skin.</param>
        /// <returns>The xdoc of the skin</returns>
        public static XDocument GetXDocSkin(Skin skin)
        {
            XDocument xDoc = new XDocument();
            // A skin without settings serialises to a document with no root element, which
            // CreateSkin reads back as a default skin.
            if (!skin.HasSkinSettings)
            {
                return xDoc;
            }

            XElement xSkin = new XElement("Skin");

            XElement xLogo = new XElement("Logo");

            // Each section element is added only when it has at least one child, and null or empty
            // values are left out, so absent settings never appear as empty tags.
            if (skin.Logo != null && skin.Logo.Length > 0)
            {
                // Logo bytes are stored as Base64 text and decoded again by CreateSkin.
                xLogo.Add(new XElement("Image", Convert.ToBase64String(skin.Logo)));
            }

            if (skin.LogoMobile != null && skin.LogoMobile.Length > 0)
            {
                xLogo.Add(new XElement("Mobile", Convert.ToBase64String(skin.LogoMobile)));
            }

            if (!string.IsNullOrEmpty(skin.SiteTitle))
            {
                xLogo.Add(new XElement("Title", skin.SiteTitle));
            }

            if (xLogo.HasElements)
            {
                xSkin.Add(xLogo);
            }

            XElement xHeader = new XElement("Header");

            if (!string.IsNullOrEmpty(skin.HeaderBackgroundColor))
            {
                xHeader.Add(new XElement("BackgroundCol", skin.HeaderBackgroundColor));
            }

            if (!string.IsNullOrEmpty(skin.HeaderFontColor))
            {
                xHeader.Add(new XElement("FontCol", skin.HeaderFontColor));
            }

            if (!string.IsNullOrEmpty(skin.HeaderLinkColor))
            {
                xHeader.Add(new XElement("FontLinkCol", skin.HeaderLinkColor));
            }

            if (!string.IsNullOrEmpty(skin.HeaderHoverColor))
            {
                xHeader.Add(new XElement("FontHoverCol", skin.HeaderHoverColor));
            }

            if (xHeader.HasElements)
            {
                xSkin.Add(xHeader);
            }

            XElement xColorScheme = new XElement("ColorScheme");

            if (!string.IsNullOrEmpty(skin.PrimaryColor))
            {
                xColorScheme.Add(new XElement("PrimaryCol", skin.PrimaryColor));
            }

            if (!string.IsNullOrEmpty(skin.SecondaryColor))
            {
                xColorScheme.Add(new XElement("SecondaryCol", skin.SecondaryColor));
            }

            if (!string.IsNullOrEmpty(skin.BackgroundColor))
            {
                xColorScheme.Add(new XElement("BackgroundCol", skin.BackgroundColor));
            }

            if (!string.IsNullOrEmpty(skin.TextLinkColor))
            {
                xColorScheme.Add(new XElement("LinkCol", skin.TextLinkColor));
            }

            if (!string.IsNullOrEmpty(skin.RequiredFieldBackground))
            {
                xColorScheme.Add(new XElement("RequiredCol", skin.RequiredFieldBackground));
            }

            if (xColorScheme.HasElements)
            {
                xSkin.Add(xColorScheme);
            }

            if (skin.CircleColors != null && skin.CircleColors.Length > 0)
            {
                XElement xColors = new XElement("CircleColors");
                foreach (string color in skin.CircleColors)
                {
                    xColors.Add(new XElement("Color", color));
                }

                if (xColors.HasElements)
                {
                    xSkin.Add(xColors);
                }
            }

            // Published is always written as an attribute of the Skin element, using the
            // JavaScript date string format that CreateSkin parses back.
            XAttribute xPub = new XAttribute("Published", DateHelper.UtcDateTimeToJsString(skin.Published));
            xSkin.Add(xPub);

            xDoc.Add(xSkin);

            return xDoc;
        }

        /// <summary>
        /// Gets the tenant skin.
        /// </summary>
        /// <param name="businessUnitGuid">The business unit GUID.</param>
        /// <param name="byPassCache">If set to <c>true</c> [by pass cache].</param>
        /// <param name="generateCss">If set to <c>true</c> [generate CSS].</param>
        /// <returns>The Skin</returns>
        public static Skin GetTenantSkin(Guid businessUnitGuid, bool byPassCache = false, bool generateCss = true)
        {
            // Caching for tenant skins is left to GlobalOptionsController, which receives
            // byPassCache. The project group GUID is left empty.
            Skin skin = CreateSkin(GlobalOptionsController.GetSkinXml(businessUnitGuid, byPassCache), businessUnitGuid, Guid.Empty);
            if (generateCss)
            {
                GenerateCss(skin);
            }

            return skin;
        }

        /// <summary>
        /// Gets the project group skin.
        /// </summary>
        /// <param name="projectGroupGuid">The project group GUID.</param>
        /// <param name="byPassCache">if set to <c>true</c> [by pass cache].</param>
        /// <returns>The skin.</returns>
        public static Skin GetProjectGroupSkin(Guid projectGroupGuid, bool byPassCache = false)
        {
            string cacheKey = projectGroupGuid.ToString() + "ProjectSkin";
            Skin skin = (Skin)m_Cache[cacheKey];
            // byPassCache forces a reload from the database and replaces the cached entry.
            if (skin == null || byPassCache)
            {
                XDocument xDoc = new XDocument();
                using (System.Data.Common.DbDataReader reader = DataService.Instance().GetProjectGroupSkin(DbUtils.Conn(), projectGroupGuid))
                {
                    // A missing row or an empty SkinXml leaves an empty document, which gives a
                    // default skin; that default skin is cached too.
                    if (reader.Read())
                    {
                        string xDocStr = reader["SkinXml"].ToString();
                        if (!string.IsNullOrEmpty(xDocStr))
                        {
                            xDoc = XDocument.Parse(xDocStr);
                        }
                    }
                }

                skin = CreateSkin(xDoc, Guid.Empty, projectGroupGuid);
                // CSS is generated before caching, so later cache hits already carry it.
                GenerateCss(skin);
                CacheItemPolicy policy = new CacheItemPolicy();
                // The expiry is absolute: an entry is dropped an hour after it was stored, however
                // often it is read.
                policy.AbsoluteExpiration = DateTimeOffset.UtcNow.AddSeconds(3600);
                m_Cache.Set(cacheKey, skin, policy);
            }

            return skin;
        }


        #region Private Methods
        private static Skin CreateSkin(XContainer xDoc, Guid businessUnitGuid, Guid projectGroupGuid, bool getCss = false)
        {
            Skin skin = new Skin();
            skin.BusinessUnitGuid = businessUnitGuid;
            skin.ProjectGroupGuid = projectGroupGuid;
            // Logos start as empty arrays rather than null, so callers can check Length without a
            // null test.
            skin.Logo = new byte[0];
            skin.LogoMobile = new byte[0];

            if (xDoc != null)
            {
                // A document without a Skin root returns the default skin, with Published left
                // unset.
                if (xDoc.Element("Skin") == null)
                {
                    return skin;
                }

                // When the Published attribute is missing, the current UTC time is used instead.
                if (xDoc.Element("Skin").Attribute("Published") == null)
                {
                    //Tenant has new theme with no published attribute
                    skin.Published = DateTime.UtcNow;
                }
                else
                {
                    skin.Published = Common.DateHelper.UtcJsStringToDateTime(xDoc.Element("Skin").Attribute("Published").Value);
                }

                if (xDoc.Descendants("Logo").Any())
                {
                    // Only the first Logo element is read; any later ones are ignored.
                    XElement logo = xDoc.Descendants("Logo").ToList()[0].Element("Image");
                    if (logo != null)
                    {
                        string base64val = logo.Value;
                        skin.Logo = Convert.FromBase64String(base64val);
                    }

                    XElement mobileLogo = xDoc.Descendants("Logo").ToList()[0].Element("Mobile");
                    if (mobileLogo != null)
                    {
                        string base64val = mobileLogo.Value;
                        skin.LogoMobile = Convert.FromBase64String(base64val);
                    }

                    XElement title = xDoc.Descendants("Logo").ToList()[0].Element("Title");
                    if (title != null)
                    {
                        skin.SiteTitle = title.Value;
                    }
                }

                if (xDoc.Descendants("Header").Any())
                {
                    // Values not present in the XML keep the skin's existing value through the
                    // fallback argument.
                    skin.HeaderBackgroundColor = GetXElementValue(xDoc, skin.HeaderBackgroundColor, "Header", "BackgroundCol");
                    skin.HeaderFontColor = GetXElementValue(xDoc, skin.HeaderFontColor, "Header", "FontCol");
                    skin.HeaderLinkColor = GetXElementValue(xDoc, skin.HeaderLinkColor, "Header", "FontLinkCol");
                    skin.HeaderHoverColor = GetXElementValue(xDoc, skin.HeaderHoverColor, "Header", "FontHoverCol");
                    if (!string.IsNullOrEmpty(skin.HeaderBackgroundColor))
                    {
                        skin.HeaderBackgroundContrast = SkinHelper.GetContrastColour(skin.HeaderBackgroundColor);
                    }
                }

                if (xDoc.Descendants("ColorScheme").Any())
                {
                    skin.PrimaryColor = GetXElementValue(xDoc, skin.PrimaryColor, "ColorScheme", "PrimaryCol");
                    skin.SecondaryColor = GetXElementValue(xDoc, skin.SecondaryColor, "ColorScheme", "SecondaryCol");
                    skin.BackgroundColor = GetXElementValue(xDoc, skin.BackgroundColor, "ColorScheme", "BackgroundCol");
                    skin.TextLinkColor = GetXElementValue(xDoc, skin.TextLinkColor, "ColorScheme", "LinkCol");
                    skin.RequiredFieldBackground = GetXElementValue(xDoc, skin.RequiredFieldBackground, "ColorScheme", "RequiredCol");

                    // The secondary shades are 20% darker and 20% lighter. When the contrast font
                    // is black ("#000000"), the shadow is a 15% lightening; otherwise the dark
                    // shade is reused.
                    if (!string.IsNullOrEmpty(skin.SecondaryColor))
                    {
                        skin.SecondaryColorDark = ModifyColour(skin.SecondaryColor, -0.2);
                        skin.SecondaryColorLight = ModifyColour(skin.SecondaryColor, 0.2);
                        skin.SecondaryLightContrastFont = SkinHelper.GetContrastColour(skin.SecondaryColorLight);

                        skin.SecondaryContrast = Common.SkinHelper.GetContrastColour(skin.SecondaryColor);

                        if (skin.SecondaryContrast == "#000000")
                        {
                            skin.SecondaryShadow = ModifyColour(skin.SecondaryColor, 0.15);
                        }
                        else
                        {
                            skin.SecondaryShadow = skin.SecondaryColorDark;
                        }

                        if (skin.SecondaryLightContrastFont == "#000000")
                        {
                            skin.SecondaryLightShadow = ModifyColour(skin.SecondaryColorLight, 0.15);
                        }
                        else
                        {
                            skin.SecondaryLightShadow = ModifyColour(skin.SecondaryColorLight, -0.15);
                        }
                    }

                    // When the primary contrast font is black, the primary shadow is darkened by
                    // 30%; otherwise it is darkened by 15%.
                    if (!string.IsNullOrEmpty(skin.PrimaryColor))
                    {
                        skin.PrimaryColorDark = ModifyColour(skin.PrimaryColor, -0.2);
                        skin.PrimaryColorLight = ModifyColour(skin.PrimaryColor, 0.2);
                        skin.PrimaryContrast = Common.SkinHelper.GetContrastColour(skin.PrimaryColor);
                        if (skin.PrimaryContrast == "#000000")
                        {
                            skin.PrimaryShadow = ModifyColour(skin.PrimaryColor, -0.3);
                        }
                        else
                        {
                            skin.PrimaryShadow = ModifyColour(skin.PrimaryColor, -0.15);
                        }
                    }

                    if (!string.IsNullOrEmpty(skin.RequiredFieldBackground))
                    {
                        // The fill is pushed 80% toward white. For "#FF0000", red stays 255 and
                        // green and blue become (255 − 0) × 0.8 = 204, which is hex CC.
                        skin.RequiredFieldFill = ModifyColour(skin.RequiredFieldBackground, 0.8);
                    }
                }

                if (xDoc.Descendants("CircleColors").Any())
                {
                    // Collects the values of the child elements of every CircleColors element, in
                    // document order.
                    List<string> skinCircleColors = xDoc.Descendants("CircleColors").Elements().Select(x => x.Value).ToList();
                    skin.CircleColors = skinCircleColors.ToArray();
                }
            }

            return skin;
        }

        /// <summary>
        /// Reads the named child of the first xParentName element, falling back to skinParameter
        /// when the child is missing. The caller must first make sure that a parent exists, as
        /// CreateSkin does with Any().
        /// </summary>
        private static string GetXElementValue(XContainer xDoc, string skinParameter, string xParentName, string xName)
        {
            XElement xEleement = xDoc.Descendants(xParentName).ToList()[0].Element(xName);
            if (xEleement != null)
            {
                return xEleement.Value;
            }

            return skinParameter;
        }

        /// <summary>
        /// Expects at least six hex digits once '#' is removed. A negative factor scales each
        /// channel by 1 + factor, so −0.2 turns 200 into 160. A positive factor moves each channel
        /// toward 255, so 0.2 turns 100 into (255 − 100) × 0.2 + 100 = 131.
        /// </summary>
        private static string ModifyColour(string hex, double correctionFactor)
        {
            hex = hex.Replace("#", "");

            Color color = Color.FromArgb(int.Parse(hex.Substring(0, 2), System.Globalization.NumberStyles.HexNumber), int.Parse(hex.Substring(2, 2), System.Globalization.NumberStyles.HexNumber), int.Parse(hex.Substring(4, 2), System.Globalization.NumberStyles.HexNumber));

            double red = color.R;
            double green = color.G;
            double blue = color.B;

            if (correctionFactor < 0)
            {
                correctionFactor = 1 + correctionFactor;
                red *= correctionFactor;
                green *= correctionFactor;
                blue *= correctionFactor;
            }
            else
            {
                red = (255 - red) * correctionFactor + red;
                green = (255 - green) * correctionFactor + green;
                blue = (255 - blue) * correctionFactor + blue;
            }

            // Convert.ToInt32 rounds to the nearest integer. For factors between −1 and 1, each
            // channel stays within 0 to 255.
            Color newColor = Color.FromArgb(Convert.ToInt32(red), Convert.ToInt32(green), Convert.ToInt32(blue));

            if (newColor.Name.Length == 6)
            {
                return "#" + newColor.Name;
            }
            else
            {
                // The eight-character name begins with the two alpha digits, which are dropped
                // here to leave the RGB part.
                return "#" + newColor.Name.Substring(2, 6);
            }
        }

        private static void GenerateCss(Skin skin)
        {
            // CSS is built only once per skin object; an existing value is kept.
            if (!skin.HasCss)
            {
                string sPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "content", "skins"));
                if (skin.HasSkinCssSettings)
                {
                    string sFile = Path.Combine(sPath, "skintemplate.css");
                    if (File.Exists(sFile))
                    {
                        // Placeholders in square brackets in the template are filled from the
                        // skin's dictionary, which uses GetImageDimensions for the logo sizes.
                        // Keys with no value leave their placeholder as it is.
                        var parameters = skin.ToDictionary(GetImageDimensions);
                        skin.Css = File.ReadAllText(sFile).FormatWith(parameters, MissingKeyBehaviour.Ignore, null, '[', ']');
                    }
                    else
                    {
                        // A missing template or a skin without CSS settings yields an empty string
                        // rather than null.
                        skin.Css = "";
                    }
                }
                else
                {
                    skin.Css = "";
                }
            }
        }

        /// <summary>
        /// Gets the size of the image.
        /// </summary>
        /// <param name="imageBytes">The image bytes.</param>
        /// <returns>Image Size</returns>
        public static Size GetImageDimensions(byte[] imageBytes)
        {
            // Null or empty bytes return a new Size with its default values, without trying to
            // decode an image.
            if (imageBytes != null && imageBytes.Length > 0)
            {
                using (Image img = Image.FromStream(new MemoryStream(imageBytes)))
                {
                    return new Size() { Width = img.Width, Height = img.Height };
                }
            }

            return new Size();
        }

        #endregion
    }
}
