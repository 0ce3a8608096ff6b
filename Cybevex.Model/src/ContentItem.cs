/*
 * Describes one stored content item with its type, category, folder, revision and modification
 * details. XmlSerializer writes most properties as attributes and skips the XmlIgnore ones, while
 * data contract serialization carries only the DataMember subset, so the two formats hold
 * different fields. The constructor sets only Description, to empty; the other strings start null.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;
using System.Runtime.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    [DataContract]
    public class ContentItem
    {
        /// <summary>
        /// Upper length for Name; this class does not check it.
        /// </summary>
        public const int NameMaxLength = 255;

        [DataMember]
        [XmlAttribute]
        public Guid ContentItemGuid { get; set; }

        [DataMember]
        [XmlAttribute]
        public string Name { get; set; }

        [DataMember]
        [XmlAttribute]
        public string Description { get; set; }

        [DataMember]
        [XmlAttribute]
        public ContentType ContentTypeId { get; set; }

        /// <summary>
        /// BusinessUnitGuid, ProviderName and IsIndexed are written to XML but not to the data
        /// contract.
        /// </summary>
        [XmlAttribute]
        public Guid BusinessUnitGuid { get; set; }

        [XmlIgnore]
        public Guid ContentDataGuid { get; set; }

        [DataMember]
        [XmlAttribute]
        public double SizeScale { get; set; }

        [DataMember]
        [XmlAttribute]
        public int CategoryId { get; set; }

        [XmlAttribute]
        public string ProviderName { get; set; }

        [XmlIgnore]
        public string ReferenceId { get; set; }

        [XmlIgnore]
        public int Approved { get; set; }

        [XmlIgnore]
        public bool HasUnapprovedRevisions { get; set; }

        [DataMember]
        [XmlAttribute]
        public string Extension { get; set; }

        [XmlIgnore]
        public Guid ModifiedByGuid { get; set; }

        [XmlIgnore]
        public string ModifiedBy { get; set; }

        [XmlIgnore]
        public DateTime ModifiedDateUtc { get; set; }

        [XmlAttribute]
        public bool IsIndexed { get; set; }

        [XmlIgnore]
        public Guid FolderGuid { get; set; }

        [XmlIgnore]
        public string FolderName { get; set; }

        /// <summary>
        /// If never set, this holds DateTime.MinValue, the default for the type.
        /// </summary>
        [XmlIgnore]
        public DateTime ExpiryDate { get; set; }

        [DataMember]
        [XmlAttribute]
        public string AlternativeText { get; set; }

        public ContentItem()
        {
            Description = "";
        }
    }
}
