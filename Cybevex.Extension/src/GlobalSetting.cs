/*
 * A plain data record for one global setting: a Guid id, a name, display and encryption flags, a
 * sort order and a default string value.
 */
using System;

namespace Cybevex.Extension
{
    public class GlobalSetting
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public bool ObfuscateDisplay { get; set; }
        public bool Encrypt { get; set; }
        public int SortOrder { get; set; }
        public string DefaultValue { get; set; }
    }
}
