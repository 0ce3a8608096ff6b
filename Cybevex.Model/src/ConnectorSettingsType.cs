using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A registered group of connector settings, with the licence module it needs, if any.
    /// </summary>
    [Serializable]
    public class ConnectorSettingsType
    {
        public Guid ConnectorSettingsTypeId { get; set; }
        public string Description { get; set; }
        public string ModuleId { get; set; }
    }
}
