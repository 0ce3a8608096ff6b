/*
 * Identifies an extension by Guid and name; its ModuleId is what IsLicensed checks.
 */
using System;

namespace Cybevex.Extension.Datasource
{
    public class ExtensionIdentity
    {
        public Guid Id { get; set; }

        public string Name { get; set; }

        public string ModuleId { get; set; }
    }
}
