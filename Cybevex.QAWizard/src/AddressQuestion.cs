/*
 * Keeps one address chosen in a wizard question and moves it to and from answer-file XML.
 * SerializeDataInternal writes a SelectedAddress element with one attribute per non-empty field
 * and a Custom child for each non-empty custom field. DeserializeDataInternal reads those
 * attributes and children back through SetAddressValue, which maps a field name, matched without
 * regard to case, onto the AddressBookItem. After loading, it calls RaiseValueChanged.
 * CheckValidityQuestion requires first and last names only when AddToAddressBook is set, and Clone
 * carries the address and both flags onto a fresh instance.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Linq;
using Cybevex.Common;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
    [Serializable]
    public sealed class AddressQuestion : Question
    {
        /// <summary>
        /// Leaves SelectedAddress null; Clone uses this constructor and assigns an address only
        /// when the source has one.
        /// </summary>
        public AddressQuestion()
        {
        }

        public AddressQuestion(Cybevex.QAWizard.Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
            // Starts with an empty item, so the XML methods have an address to read from and write
            // into without a null check.
            SelectedAddress = new AddressBookItem();
        }

        /// <summary>
        /// Changed field by field by SetAddressValue during load rather than replaced, so fields
        /// absent from the XML keep their current values.
        /// </summary>
        public AddressBookItem SelectedAddress { get; set; }
        /// <summary>
        /// Written to XML only while in progress, and makes CheckValidityQuestion demand names.
        /// </summary>
        public bool AddToAddressBook { get; set; }
        /// <summary>
        /// Neither written nor read by the XML methods here; only Clone carries it over.
        /// </summary>
        public int SelectedAddressBookItem { get; set; }

        /// <summary>
        /// Does nothing unless IsParentQuestion is true, so calling it on a child question raises
        /// no events.
        /// </summary>
        public void RaiseValueChanged()
        {
            if (IsParentQuestion)
            {
                foreach (AddressAnswer answer in Answers)
                {
                    answer.OnValueChanged();
                }

                // Fires after every answer has been told, so question-level listeners see answers
                // already updated.
                OnValueChanged(new ValueChangedEventArgs(WizardFragment));
            }
        }

        /// <summary>
        /// Appends one SelectedAddress element to questionNode; format, includeDefaults,
        /// labelsNode, providedData and forceQuestion are not used here.
        /// </summary>
        protected override void SerializeDataInternal(AnswerFileFormat format, bool inProgress, bool includeDefaults, XDocument xmlDom, XElement labelsNode, Dictionary<Guid, string> providedData, XElement questionNode, ref bool forceQuestion)
        {
            var address = SelectedAddress;
            var addressNode = new XElement("SelectedAddress");

            // AddressId is always written, even when zero, unlike the string fields below, which
            // are skipped when empty.
            addressNode.Add(new XAttribute("AddressId", address.AddressId.ToString()));

            // Null or empty fields are left out rather than written as empty attributes, so on
            // reload those properties keep whatever value the item already had.
            if (!string.IsNullOrEmpty(address.EmailAddress))
            {
                addressNode.Add(new XAttribute("EmailAddress", XmlHelper.GetString(address.EmailAddress)));
            }

            if (!string.IsNullOrEmpty(address.FaxNumber))
            {
                addressNode.Add(new XAttribute("FaxNumber", XmlHelper.GetString(address.FaxNumber)));
            }

            if (!string.IsNullOrEmpty(address.FirstName))
            {
                addressNode.Add(new XAttribute("FirstName", XmlHelper.GetString(address.FirstName)));
            }

            if (!string.IsNullOrEmpty(address.FullName))
            {
                addressNode.Add(new XAttribute("FullName", XmlHelper.GetString(address.FullName)));
            }

            if (!string.IsNullOrEmpty(address.LastName))
            {
                addressNode.Add(new XAttribute("LastName", XmlHelper.GetString(address.LastName)));
            }

            if (!string.IsNullOrEmpty(address.Organisation))
            {
                addressNode.Add(new XAttribute("Organisation", XmlHelper.GetString(address.Organisation)));
            }

            if (!string.IsNullOrEmpty(address.PhoneNumber))
            {
                addressNode.Add(new XAttribute("PhoneNumber", XmlHelper.GetString(address.PhoneNumber)));
            }

            // Postal and street parts are flattened with a prefix, for example
            // PostalAddress.Suburb becomes PostalSuburb; DeserializeDataInternal matches these
            // names in lower case.
            if (!string.IsNullOrEmpty(address.PostalAddress.Address1))
            {
                addressNode.Add(new XAttribute("PostalAddress1", XmlHelper.GetString(address.PostalAddress.Address1)));
            }

            if (!string.IsNullOrEmpty(address.PostalAddress.Address2))
            {
                addressNode.Add(new XAttribute("PostalAddress2", XmlHelper.GetString(address.PostalAddress.Address2)));
            }

            if (!string.IsNullOrEmpty(address.PostalAddress.Country))
            {
                addressNode.Add(new XAttribute("PostalCountry", XmlHelper.GetString(address.PostalAddress.Country)));
            }

            if (!string.IsNullOrEmpty(address.PostalAddress.Postcode))
            {
                addressNode.Add(new XAttribute("PostalPostcode", XmlHelper.GetString(address.PostalAddress.Postcode)));
            }

            if (!string.IsNullOrEmpty(address.PostalAddress.State))
            {
                addressNode.Add(new XAttribute("PostalState", XmlHelper.GetString(address.PostalAddress.State)));
            }

            if (!string.IsNullOrEmpty(address.PostalAddress.Suburb))
            {
                addressNode.Add(new XAttribute("PostalSuburb", XmlHelper.GetString(address.PostalAddress.Suburb)));
            }

            if (!string.IsNullOrEmpty(address.Prefix))
            {
                addressNode.Add(new XAttribute("Prefix", XmlHelper.GetString(address.Prefix)));
            }

            if (!string.IsNullOrEmpty(address.Salutation))
            {
                addressNode.Add(new XAttribute("Salutation", XmlHelper.GetString(address.Salutation)));
            }

            if (!string.IsNullOrEmpty(address.StreetAddress.Address1))
            {
                addressNode.Add(new XAttribute("StreetAddress1", XmlHelper.GetString(address.StreetAddress.Address1)));
            }

            if (!string.IsNullOrEmpty(address.StreetAddress.Address2))
            {
                addressNode.Add(new XAttribute("StreetAddress2", XmlHelper.GetString(address.StreetAddress.Address2)));
            }

            if (!string.IsNullOrEmpty(address.StreetAddress.Country))
            {
                addressNode.Add(new XAttribute("StreetCountry", XmlHelper.GetString(address.StreetAddress.Country)));
            }

            if (!string.IsNullOrEmpty(address.StreetAddress.Postcode))
            {
                addressNode.Add(new XAttribute("StreetPostcode", XmlHelper.GetString(address.StreetAddress.Postcode)));
            }

            if (!string.IsNullOrEmpty(address.StreetAddress.State))
            {
                addressNode.Add(new XAttribute("StreetState", XmlHelper.GetString(address.StreetAddress.State)));
            }

            if (!string.IsNullOrEmpty(address.StreetAddress.Suburb))
            {
                addressNode.Add(new XAttribute("StreetSuburb", XmlHelper.GetString(address.StreetAddress.Suburb)));
            }

            if (!string.IsNullOrEmpty(address.Title))
            {
                addressNode.Add(new XAttribute("Title", XmlHelper.GetString(address.Title)));
            }

            // A file that is not in progress drops this flag, so loading it leaves
            // AddToAddressBook unchanged.
            if (inProgress)
            {
                addressNode.Add(new XAttribute("AddToAddressBook", AddToAddressBook.ToString()));
            }

            // Custom fields with an empty value are skipped; a field with CustomFieldId 7 becomes
            // a Custom child with id="7" and its value in v.
            foreach (AddressCustomField field in address.CustomFields)
            {
                if (string.IsNullOrEmpty(field.Value))
                {
                    continue;
                }

                var customNode = new XElement("Custom");
                customNode.Add(new XAttribute("id", field.CustomFieldId.ToString()));
                customNode.Add(new XAttribute("v", XmlHelper.GetString(field.Value)));
                addressNode.Add(customNode);
            }            

            questionNode.Add(addressNode);
        }

        /// <summary>
        /// A null questionNode is ignored entirely and raises no change event.
        /// </summary>
        protected override void DeserializeDataInternal(XElement questionNode, DefaultInfo defaultInfo)
        {
            if (questionNode != null)
            {
                var addressNode = questionNode.Element("SelectedAddress");
                XAttribute attribute = addressNode.FirstAttribute;
                while (attribute != null)
                {
                    // Names are lowercased before matching, so "FirstName" and "firstname" both
                    // land here; unknown attributes fall to default and are ignored.
                    switch (attribute.Name.LocalName.ToLowerInvariant())
                    {
                        case "addressid":
                        case "fullname":
                        case "organisation":
                        case "streetaddress1":
                        case "streetaddress2":
                        case "streetpostcode":
                        case "streetsuburb":
                        case "streetstate":
                        case "streetcountry":
                        case "postaladdress1":
                        case "postaladdress2":
                        case "postalpostcode":
                        case "postalsuburb":
                        case "postalstate":
                        case "postalcountry":
                        case "prefix":
                        case "salutation":
                        case "lastname":
                        case "firstname":
                        case "title":
                        case "phonenumber":
                        case "faxnumber":
                        case "emailaddress":
                            // Passes the name in its original case; SetAddressValue lowercases it
                            // again for its own switch.
                            SetAddressValue(this.SelectedAddress, attribute.Name.LocalName, Convert.ToString(attribute.Value));
                            break;  
                        case "addtoaddressbook":
                            this.AddToAddressBook = GeneralFunctions.ToBool(attribute.Value);
                            break;
                        default:
                            // Attributes named Custom_<id> are also taken as custom fields, but
                            // this prefix check is case-sensitive, so "custom_7" is ignored.
                            if (attribute.Name.LocalName.StartsWith("Custom_", StringComparison.Ordinal))
                            {
                                SetAddressValue(this.SelectedAddress, attribute.Name.LocalName, Convert.ToString(attribute.Value));
                            }
                            break;
                    }

                    attribute = attribute.NextAttribute;
                }

                // Only Custom child elements are handled; any other child is skipped.
                foreach (var node in addressNode.Elements())
                {
                    switch (node.Name.LocalName.ToLowerInvariant())
                    {
                        case "custom":
                            // Prefixing the id turns id="7" into "Custom_7", so it goes down the
                            // same default branch in SetAddressValue as a Custom_ attribute.
                            SetAddressValue(this.SelectedAddress, "Custom_" + node.Attribute("id").Value, node.Attribute("v").Value);
                            break;
                    }
                }

                // Raised once after all attributes and children are applied, so listeners see the
                // complete address.
                RaiseValueChanged();
            }
        }

        /// <summary>
        /// Applies one named value to destAddress; known names set one property, and names starting
        /// with "Custom_" update or add a custom field.
        /// </summary>
        private void SetAddressValue(AddressBookItem destAddress, string addressField, string value)
        {
            switch (addressField.ToLowerInvariant())
            {
                case "addressid":
                    // Convert.ToInt32 throws FormatException for non-numeric text and
                    // OverflowException for values outside int range.
                    destAddress.AddressId = System.Convert.ToInt32(value);
                    break;
                case "emailaddress":
                    destAddress.EmailAddress = value;
                    break;
                case "faxnumber":
                    destAddress.FaxNumber = value;
                    break;
                case "firstname":
                    destAddress.FirstName = value;
                    break;
                case "fullname":
                    destAddress.FullName = value;
                    break;
                case "lastname":
                    destAddress.LastName = value;
                    break;
                case "organisation":
                    destAddress.Organisation = value;
                    break;
                case "phonenumber":
                    destAddress.PhoneNumber = value;
                    break;
                case "postaladdress1":
                    destAddress.PostalAddress.Address1 = value;
                    break;
                case "postaladdress2":
                    destAddress.PostalAddress.Address2 = value;
                    break;
                case "postalcountry":
                    destAddress.PostalAddress.Country = value;
                    break;
                case "postalpostcode":
                    destAddress.PostalAddress.Postcode = value;
                    break;
                case "postalstate":
                    destAddress.PostalAddress.State = value;
                    break;
                case "postalsuburb":
                    destAddress.PostalAddress.Suburb = value;
                    break;
                case "prefix":
                    destAddress.Prefix = value;
                    break;
                case "salutation":
                    destAddress.Salutation = value;
                    break;
                case "streetaddress1":
                    destAddress.StreetAddress.Address1 = value;
                    break;
                case "streetaddress2":
                    destAddress.StreetAddress.Address2 = value;
                    break;
                case "streetcountry":
                    destAddress.StreetAddress.Country = value;
                    break;
                case "streetpostcode":
                    destAddress.StreetAddress.Postcode = value;
                    break;
                case "streetstate":
                    destAddress.StreetAddress.State = value;
                    break;
                case "streetsuburb":
                    destAddress.StreetAddress.Suburb = value;
                    break;
                case "title":
                    destAddress.Title = value;
                    break;
                default:
                    bool found = false;
                    // The prefix must match exactly in case; any other unknown name is silently
                    // ignored.
                    if (addressField.StartsWith("Custom_", StringComparison.Ordinal))
                    {
                        // Leaves just the id text, for example "Custom_7" becomes "7".
                        addressField = addressField.Replace("Custom_", "");
                        foreach (AddressCustomField field in destAddress.CustomFields)
                        {
                            // The id is compared as text, and the loop does not stop at the first
                            // match, so every entry with that id gets the value.
                            if (field.CustomFieldId.ToString() == addressField)
                            {
                                field.Value = value;
                                found = true;
                            }
                        }

                        if (!found)
                        {
                            // With no match, a new entry is appended; for "Custom_7" it gets
                            // CustomFieldId 7 and AddressCustomFieldId -7.
                            AddressCustomField addressCustomField = new AddressCustomField();
                            addressCustomField.AddressCustomFieldId = -Convert.ToInt32(addressField);
                            addressCustomField.CustomFieldId = Convert.ToInt32(addressField);
                            addressCustomField.Value = value;
                            destAddress.CustomFields.Add(addressCustomField);
                        }
                    }
                    break;
            }
        }

        internal override bool CheckValidityQuestion()
        {
            if (AddToAddressBook)
            {
                // Whitespace-only names count as missing, so "  " fails just like null.
                if (string.IsNullOrWhiteSpace(SelectedAddress.FirstName)
                    || string.IsNullOrWhiteSpace(SelectedAddress.LastName))
                {
                    // The message is left on the question for the caller to show; returning false
                    // is the only other signal.
                    this.LastValidationMessage = Resources.Strings.FirstNameAndLastNameRequired;
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Builds a new instance with the parameterless constructor, lets the inherited Clone
        /// helper fill in the shared question state, then copies the address-specific state.
        /// </summary>
        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            AddressQuestion newQuestion = new AddressQuestion();

            Clone(newQuestion, wizardFragment, layoutParent, layoutRepeatParent, addFunction);

            // Without this null check, a source created by the parameterless constructor would
            // throw; its clone keeps a null address instead.
            if (this.SelectedAddress != null)
                newQuestion.SelectedAddress = this.SelectedAddress.Clone();

            // Both flags are copied by value, so the clone can change them without affecting the
            // source.
            newQuestion.AddToAddressBook = this.AddToAddressBook;
            newQuestion.SelectedAddressBookItem = this.SelectedAddressBookItem;

            return newQuestion;
        }        

    }
}
