/*
 * A data record, exposed by ExtensionBase, that holds a Guid, a name and a string ModuleId.
 */
using System;

namespace Cybevex.Extension
{
    public class GlobalSettingIdentity
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string ModuleId { get; set; }
    }
}
