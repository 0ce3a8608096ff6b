/*
 * Picks the culture, UI language and time zone for a user. Each falls back from the user's own
 * value to the business unit's default and then to the machine's setting. The language path also
 * checks each candidate against a fixed list of supported UI cultures, and it ends at "en" when
 * nothing matches. Culture and time zone values are returned as given, without validation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;

namespace Cybevex.Controller
{
    /// <summary>
    /// Performs cultural and global processing for the application
    /// </summary>
    public class LocalisationHelper
    {
        private static string[] m_SupportUICultures = new string[] { "ar", "zh-hans", "zh-hant", "nl", "en", "en-us", "fr", "fr-ca", "de", "ko", "pt", "es", "th" };

        /// <summary>
        /// The list is rebuilt from the fixed names and the installed cultures on every read; it is
        /// not cached.
        /// </summary>
        public static List<CultureInfo> SupportedUICultures
        {
            get
            {
                List<CultureInfo> language = new List<CultureInfo>();
                CultureInfo[] cultures = CultureInfo.GetCultures(CultureTypes.InstalledWin32Cultures);

                foreach (string culture in m_SupportUICultures)
                {
                    CultureInfo ci = new CultureInfo(culture);
                    language.Add(ci);

                    //If it's a language, add in any country cultures
                    if (ci.IsNeutralCulture)
                    {
                        // A neutral entry such as "fr" also pulls in the installed cultures whose
                        // parent is that neutral culture. An entry that is listed explicitly, like
                        // "fr-ca", can therefore appear twice.
                        var cultureSpecifics = cultures.Where(s => s.Parent.Name == ci.Name);
                        language.AddRange(cultureSpecifics.ToList());
                    }
                }
                return language;
            }
        }

        public static string GetCulture(string userCulture, Guid businessUnitGuid)
        {
            // The business unit is looked up only when the user has no culture of their own.
            if (string.IsNullOrEmpty(userCulture))
            {
                var businessUnit = BusinessUnitController.GetBusinessUnit(businessUnitGuid);
                if (string.IsNullOrEmpty(businessUnit.DefaultCulture))
                {
                    return System.Globalization.CultureInfo.InstalledUICulture.Name;
                }
                else
                {
                    return businessUnit.DefaultCulture;
                }
            }
            else
            {
                return userCulture;
            }
        }

        /// <summary>
        /// Tries the user's language, then the business unit default, then the installed UI
        /// culture. It returns the first one that is supported, lowercased; for example, "en-US"
        /// returns "en-us".
        /// </summary>
        public static string GetLanguage(string userLanguage, Guid businessUnitGuid)
        {
            string language = GetSupportedLanguage(userLanguage);
            if (language != null)
            {
                return language;
            }

            language = GetSupportedLanguage(BusinessUnitController.GetBusinessUnit(businessUnitGuid).DefaultLanguage);
            if (language != null)
            {
                return language;
            }

            language = GetSupportedLanguage(System.Globalization.CultureInfo.InstalledUICulture.Name);
            if (language != null)
            {
                return language;
            }

            return "en";
        }

        private static string GetSupportedLanguage(string lang)
        {
            try
            {
                // Contains relies on CultureInfo equality, so the match is by culture rather than
                // by exact string. An unknown name throws CultureNotFoundException, which is
                // caught so the caller moves on to its next fallback.
                if (!string.IsNullOrEmpty(lang) && SupportedUICultures.Contains(new CultureInfo(lang)))
                {
                    return lang.ToLowerInvariant();
                }
            }
            catch (CultureNotFoundException)
            {
            }

            return null;
        }

        /// <summary>
        /// Follows the same order as GetCulture: the user's value, then the business unit default,
        /// then the local machine's time zone id.
        /// </summary>
        public static string GetTimeZone(string userTimeZone, Guid businessUnitGuid)
        {
            if (string.IsNullOrEmpty(userTimeZone))
            {
                var businessUnit = BusinessUnitController.GetBusinessUnit(businessUnitGuid);
                if (string.IsNullOrEmpty(businessUnit.DefaultTimezone))
                {
                    return TimeZoneInfo.Local.Id;
                }
                else
                {
                    return businessUnit.DefaultTimezone;
                }
            }
            else
            {
                return userTimeZone;
            }
        }
    }
}
