/*
 * Thrown when a document declares a version newer than the upgrader supports, and carries both
 * version strings.
 */
using System;

namespace Cybevex.Upgrade.Packaging
{
    public class XtfVersionException : Exception
    {
        public string SupportedVersion { get; set; }
        public string XtfVersion { get; set; }

        public XtfVersionException(string supportedVersion, string xtfVersion)
        {
            SupportedVersion = supportedVersion;
            XtfVersion = xtfVersion;
        }
    }
}
