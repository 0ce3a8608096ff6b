/*
 * Holds one custom field value for an address. XmlSerializer writes its id as an ID element and
 * omits AddressId.
 */
using System;
using System.Xml.Serialization;
using System.ComponentModel.DataAnnotations;

namespace Cybevex.Model
{
    [Serializable]
    public class AddressCustomField
    {
        [XmlElement("ID")]
        public int AddressCustomFieldId { get; set; }

        [XmlIgnore]
        public int AddressId { get; set; }
        public int CustomFieldId { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Value { get; set; }
        public int ValidationType { get; set; }

        public AddressCustomField Clone()
        {
            // Copies all five properties; Value is an immutable string, so the copy shares no
            // mutable state with the source.
            return new AddressCustomField() { AddressCustomFieldId = this.AddressCustomFieldId, 
                AddressId = this.AddressId, 
                CustomFieldId = this.CustomFieldId, 
                Value = this.Value,
                ValidationType = this.ValidationType };
        }
    }
}
