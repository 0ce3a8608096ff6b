using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A response metadata field defined for a tenant.
    /// </summary>
    [Serializable]
    public class ResponseMetadataField
    {
        public Guid ResponseMetadataFieldGuid { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public string Name { get; set; }
    }
}
