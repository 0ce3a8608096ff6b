using System.Xml;

namespace Cybevex.Controller
{
    /// <summary>
    /// Provides helper methods for creating secure XML reader settings to prevent XML External Entity (XXE) attacks.
    /// </summary>
    public class XmlSettingsHelper
    {
        /// <summary>
        /// Creates secure XML reader settings with DTD processing disabled to prevent XXE attacks.
        /// </summary>
        /// <returns>Secure XmlReaderSettings instance.</returns>
        public static XmlReaderSettings CreateSecureXmlReaderSettings()
        {
            return new XmlReaderSettings
            {
                IgnoreComments = true,
                IgnoreProcessingInstructions = true,
                DtdProcessing = DtdProcessing.Ignore,
                XmlResolver = null,
                MaxCharactersFromEntities = 10000
            };
        }

        /// <summary>
        /// Creates secure XML reader settings that allow character entities but disable external entity resolution.
        /// </summary>
        /// <returns>Secure XmlReaderSettings instance with character entities allowed.</returns>
        public static XmlReaderSettings CreateSecureXmlReaderSettingsWithCharEntities()
        {
            return new XmlReaderSettings
            {
                IgnoreComments = true,
                IgnoreProcessingInstructions = true,
                DtdProcessing = DtdProcessing.Parse,
                XmlResolver = null,
                MaxCharactersFromEntities = 10000
            };
        }
    }
}
