/*
 * Routing type definition serialized as XML attributes, except RunForAllProjects and ModuleId,
 * which XmlIgnore keeps out of XML; the collection indexes types by RoutingTypeId and throws on
 * duplicates.
 */
using System;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    public class RoutingType
    {
        [XmlAttribute]
        public Guid RoutingTypeId { get; set; }
        [XmlAttribute]
        public string Description { get; set; }
        [XmlAttribute]
        public bool SupportsUI { get; set; }
        [XmlAttribute]
        public bool SupportsRun { get; set; }
        [XmlAttribute]
        public bool SupportsRecurring { get; set; }
        [XmlIgnore]
        public bool RunForAllProjects { get; set; }
        [XmlIgnore]
        public string ModuleId { get; set; }
        [XmlAttribute]
        public int UsesDocuments { get; set; }
    }

    [Serializable]
    public class RoutingTypeCollection : System.Collections.ObjectModel.KeyedCollection<Guid, RoutingType>
    {
        protected override Guid GetKeyForItem(RoutingType item)
        {
            return item.RoutingTypeId;
        }
    }
}
