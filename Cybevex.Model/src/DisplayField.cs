using System;
using System.Xml.Serialization;
#if PORTABLE
#endif

namespace Cybevex.Model
{
	[Serializable()]
    public class DisplayField
    {
        [XmlAttribute()]
        public string Name { get; set; }

        [XmlAttribute()]
        public Guid DataObjectGuid { get; set; }

        [XmlAttribute()]
        [System.ComponentModel.DefaultValueAttribute(true)]
        public bool Sortable { get; set; } = true;

        [XmlAttribute()]
        [System.ComponentModel.DefaultValueAttribute("")]
        public string DisplayName { get; set; }

        [XmlAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool OperationsDropdown { get; set; }

        [XmlAttribute()]
        public LinkType Link { get; set; }

        [XmlAttribute()]
        [System.ComponentModel.DefaultValueAttribute("")]
        public string ColumnTitle { get; set; }

        [XmlAttribute()]
        [System.ComponentModel.DefaultValueAttribute("")]
        public string Formula { get; set; }

        public DisplayField Clone()
        {
            return (DisplayField)MemberwiseClone();
        }

        public override string ToString()
        {
            return this.Name;
        }
    }
}
