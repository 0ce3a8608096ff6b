/*
 * An exception whose message is the given provider name, with a NoLicense flag that is set at
 * construction and can be changed afterwards.
 */
using System;

namespace Cybevex.Extension
{
    public class ExtensionNotInstalledException : Exception
    {
        public bool NoLicense { get; set; }

        public ExtensionNotInstalledException(string providerName, bool noLicense) : base(providerName)
        {
            NoLicense = noLicense;
        }
    }
}
