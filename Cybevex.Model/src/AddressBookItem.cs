/*
 * Joins a contact's own fields with a street address, a postal address and a keyed set of custom
 * field values. The constructor fills every string with empty and creates both addresses and the
 * custom field collection, so a new item has no null members. Clone makes a deep copy: each
 * address through Address.Clone and each custom field through AddressCustomField.Clone, added to
 * the new item's own collection. GetCustomFieldTypeId reads only its arguments, not this item.
 */
using System;
using System.Linq;
using System.ComponentModel.DataAnnotations;

namespace Cybevex.Model
{
    [Serializable]
    public class AddressBookItem
    {
        public int AddressId { get; set; }
        public int TypeId { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Reference { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Prefix { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string FirstName { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string LastName { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string FullName { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Salutation { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Title { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string Organisation { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string PhoneNumber { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string FaxNumber { get; set; }

        [DisplayFormat(ConvertEmptyStringToNull = false)]
        public string EmailAddress { get; set; }

        /// <summary>
        /// Created empty by the constructor; Clone calls Clone on it, so it must not be null when
        /// the item is cloned.
        /// </summary>
        public Address StreetAddress { get; set; }

        /// <summary>
        /// Same rule as StreetAddress: Clone fails with a NullReferenceException if this has been
        /// set to null.
        /// </summary>
        public Address PostalAddress { get; set; }

        /// <summary>
        /// Keyed by AddressCustomFieldId as text, so two fields with the same id cannot both be
        /// added.
        /// </summary>
        public AddressCustomFieldCollection CustomFields { get; set; }

        public bool EmailIndividualMembers { get; set; }

        public AddressBookItem()
        {
            Reference = string.Empty;
            Prefix = string.Empty;
            FirstName = string.Empty;
            LastName = string.Empty;
            FullName = string.Empty;
            Salutation = string.Empty;
            Title = string.Empty;
            Organisation = string.Empty;
            PhoneNumber = string.Empty;
            FaxNumber = string.Empty;
            EmailAddress = string.Empty;
            StreetAddress = new Address();
            PostalAddress = new Address();
            CustomFields = new AddressCustomFieldCollection();
        }

        /// <summary>
        /// Matches titles ordinally, ignoring case, and takes the first match in list order. If
        /// nothing matches, it returns the default value of ValidationType. A null customFieldList
        /// throws ArgumentNullException from Where.
        /// </summary>
        public ValidationType GetCustomFieldTypeId(string addressFieldName, CustomFieldCollection customFieldList)
        {
            return customFieldList.Where(cf => cf.Title.Equals(addressFieldName, StringComparison.OrdinalIgnoreCase)).
                Select(cf => cf.ValidationType).
                FirstOrDefault();
        }

        /// <summary>
        /// The new item's constructor has already created its addresses and collection; the copies
        /// below replace the addresses and fill the collection.
        /// </summary>
        public AddressBookItem Clone()
        {
            var newAddressBookItem = new AddressBookItem();
            newAddressBookItem.AddressId = AddressId;
            newAddressBookItem.TypeId = TypeId;
            newAddressBookItem.Reference = Reference;
            newAddressBookItem.Prefix = Prefix;
            newAddressBookItem.FirstName = FirstName;
            newAddressBookItem.LastName = LastName;
            newAddressBookItem.FullName = FullName;
            newAddressBookItem.Salutation = Salutation;
            newAddressBookItem.Title = Title;
            newAddressBookItem.Organisation = Organisation;
            newAddressBookItem.PhoneNumber = PhoneNumber;
            newAddressBookItem.FaxNumber = FaxNumber;
            newAddressBookItem.EmailAddress = EmailAddress;
            newAddressBookItem.EmailIndividualMembers = EmailIndividualMembers;
            newAddressBookItem.StreetAddress = StreetAddress.Clone();
            newAddressBookItem.PostalAddress = PostalAddress.Clone();
            // Each custom field is cloned before being added, so editing a field in the copy does
            // not change the source item.
            foreach (AddressCustomField cf in CustomFields)
            {
                newAddressBookItem.CustomFields.Add(cf.Clone());
            }

            return newAddressBookItem;
        }
    }
}
