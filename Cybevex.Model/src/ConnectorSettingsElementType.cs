using System;

namespace Cybevex.Model
{
    /// <summary>
    /// One setting of a connector settings type and its value for a tenant.
    /// </summary>
    [Serializable]
    public class ConnectorSettingsElementType
    {
        public Guid ConnectorSettingsElementTypeId { get; set; }
        public Guid ConnectorSettingsTypeId { get; set; }
        public string Description { get; set; }
        public bool Encrypt { get; set; }
        public bool ObfuscateDisplay { get; set; }
        public string ElementValue { get; set; }
    }
}
