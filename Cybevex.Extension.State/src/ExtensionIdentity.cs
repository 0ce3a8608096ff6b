/*
 * Plain data record naming an extension by id, name and module id.
 */
using System;

namespace Cybevex.Extension.State
{
    public class ExtensionIdentity
    {
        public Guid Id { get; set; }

        public string Name { get; set; }

        public string ModuleId { get; set; }
    }
}
