using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A field of a data object's schema.
    /// </summary>
    [Serializable]
    public class SchemaField
    {
        public Guid DataObjectGuid { get; set; }
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public bool IsRepeated { get; set; }
        public string HierarchyParentName { get; set; }
    }
}
