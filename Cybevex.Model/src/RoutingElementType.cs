/*
 * Routing element definition whose properties all serialize as XML attributes, and a collection
 * indexed by RoutingElementTypeId in which adding a duplicate id throws.
 */
using System;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    public class RoutingElementType
    {
        [XmlAttribute]
        public Guid RoutingElementTypeId { get; set; }
        [XmlAttribute]
        public Guid RoutingTypeId { get; set; }
        [XmlAttribute]
        public string Description { get; set; }
        [XmlAttribute]
        public int ElementLimit { get; set; }
        [XmlAttribute]
        public bool Required { get; set; }
        [XmlAttribute]
        public bool AllowTranslation { get; set; }
        [XmlAttribute]
        public bool IsKeyValue { get; set; }
        [XmlAttribute]
        public ValueTypes ValueType { get; set; }
        [XmlAttribute]
        public string EnumValues { get; set; }
        /// <summary>
        /// Non-nullable, so when unset it holds Guid.Empty rather than null.
        /// </summary>
        [XmlAttribute]
        public Guid ParentRoutingElementTypeId { get; set; }
   }

    /// <summary>
    /// The XmlInclude below registers CustomQuestionOutput as a known type for XmlSerializer when
    /// it handles this collection.
    /// </summary>
    [Serializable]
    [XmlInclude(typeof(CustomQuestionOutput))]
    public class RoutingElementTypeCollection : System.Collections.ObjectModel.KeyedCollection<Guid, RoutingElementType>
    {
        protected override Guid GetKeyForItem(RoutingElementType item)
        {
            return item.RoutingElementTypeId;
        }
    }
}
