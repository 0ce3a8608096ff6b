/*
 * Reads one field of the address book item chosen on the parent AddressQuestion, picked by the
 * answer model's DataField, and can pass it through the inherited FormatData. GetAddressValue maps
 * the field name, in any case, to an address property, a session value or a custom field value
 * fetched through the data service. Unknown fields, or custom fields with no data, give an empty
 * string. GetValueAsString reuses the unformatted output for answer files, and Clone builds a
 * fresh instance through the base class's Clone helper.
 */
using System;
using System.Resources;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.QAWizard
{
	[Serializable]
	public sealed class AddressAnswer: Answer
	{
		public AddressQuestion AddressQuestion
		{
			// The cast assumes the parent question is an AddressQuestion; any other question type
			// throws InvalidCastException here.
			get { return (AddressQuestion)Question; }
		}

		/// <summary>
		/// Used by Clone, which creates an empty instance and then fills its state through the base
		/// CloneInit.
		/// </summary>
		public AddressAnswer(){}

		public AddressAnswer(Design.Answer answerModel, Question parentQuestion)
			: base(answerModel, parentQuestion)
		{
		}

		public override object OutputValue(bool formatOutput)
		{
			var addressData = GetAddressValue(AddressQuestion.SelectedAddress, AnswerModel.DataField);
			
			// Formatting runs only when asked for, when a format string exists and when the
			// value's text is non-empty, so a blank result such as the "" for no selected address
			// comes back unformatted.
			if (formatOutput && !string.IsNullOrEmpty(AnswerModel.FormatString)
				&& addressData != null && !string.IsNullOrEmpty(addressData.ToString()))
			{
				addressData = FormatData(addressData, AnswerModel.FormatString);
			}

			return addressData;
		}

		private object GetAddressValue(AddressBookItem sourceAddress, string addressField)
		{
			// These two flags mark a requested address block that is wholly blank, so the switch
			// reads the same part from the other block. For example, "street_address_1" with all
			// six street parts empty returns PostalAddress.Address1.
			var isCopyStreetAddress = false;
			var isCopyPostalAddress = false;

			//The 2014 engine returned a blank string, rather than null, if an answer is not active.
			if (sourceAddress == null || (Question.WizardFragment.IsCompatible(CompatibilityLevel.Version2014) && !IsActive))
			{
				// With no address selected the result is also blank, whatever field is asked for.
				return "";
			}

			// Only the block named by the field's prefix is tested, so at most one flag is set.
			// The prefix test ignores case, matching the lowercased switch below.
			if (addressField.StartsWith("street_address", StringComparison.OrdinalIgnoreCase))
			{
				if (string.IsNullOrEmpty(sourceAddress.StreetAddress.Address1) &&
				    string.IsNullOrEmpty(sourceAddress.StreetAddress.Address2) &&
				    string.IsNullOrEmpty(sourceAddress.StreetAddress.Country) &&
				    string.IsNullOrEmpty(sourceAddress.StreetAddress.Postcode) &&
				    string.IsNullOrEmpty(sourceAddress.StreetAddress.State) &&
				    string.IsNullOrEmpty(sourceAddress.StreetAddress.Suburb))
				{
					isCopyStreetAddress = true;
				}
			}
			else if (addressField.StartsWith("postal_address",
				StringComparison.OrdinalIgnoreCase))
			{
				if (string.IsNullOrEmpty(sourceAddress.PostalAddress.Address1) &&
				    string.IsNullOrEmpty(sourceAddress.PostalAddress.Address2) &&
				    string.IsNullOrEmpty(sourceAddress.PostalAddress.Country) &&
				    string.IsNullOrEmpty(sourceAddress.PostalAddress.Postcode) &&
				    string.IsNullOrEmpty(sourceAddress.PostalAddress.State) &&
				    string.IsNullOrEmpty(sourceAddress.PostalAddress.Suburb))
				{
					isCopyPostalAddress = true;
				}				
			}

			// Lowercasing lets design field names match the cases below in any letter case.
			switch (addressField.ToLowerInvariant())
			{
				case "address_id":
					return sourceAddress.AddressId;
				case "addresstype_id":
					return sourceAddress.TypeId;
				case "user_id":
					// The user and user group IDs come from the wizard session, not from the
					// selected address.
					return Question.WizardFragment.WizardSession.UserID;
				case "usergroup_id":
					return Question.WizardFragment.WizardSession.Variables.UserGroupId;
				case "address_reference":
					return sourceAddress.Reference;
				case "prefix":
					return sourceAddress.Prefix;
				case "first_name":
					return sourceAddress.FirstName;
				case "last_name":
					return sourceAddress.LastName;
				case "full_name":
					return sourceAddress.FullName;
				case "salutation_name":
					// An empty salutation falls back to the full name. The fallback is written
					// back onto the address item, so later reads of Salutation also see the full
					// name.
					if (string.IsNullOrEmpty(sourceAddress.Salutation) && !string.IsNullOrEmpty(sourceAddress.FullName))
					{
						sourceAddress.Salutation = sourceAddress.FullName;
					}
					return sourceAddress.Salutation;
				case "title":
					return sourceAddress.Title;
				case "organisation_name":
					return sourceAddress.Organisation;
				case "phone_number":
					return sourceAddress.PhoneNumber;
				case "fax_number":
					return sourceAddress.FaxNumber;
				case "email_address":
					return sourceAddress.EmailAddress;
				case "street_address_1":
					return isCopyStreetAddress ? sourceAddress.PostalAddress.Address1 : sourceAddress.StreetAddress.Address1;
				case "postal_address_1":
					return isCopyPostalAddress ? sourceAddress.StreetAddress.Address1 : sourceAddress.PostalAddress.Address1;
				case "street_address_2":
					return isCopyStreetAddress ? sourceAddress.PostalAddress.Address2 : sourceAddress.StreetAddress.Address2;
				case "postal_address_2":
					return isCopyPostalAddress ? sourceAddress.StreetAddress.Address2 : sourceAddress.PostalAddress.Address2;
				case "street_address_suburb":
					return isCopyStreetAddress ? sourceAddress.PostalAddress.Suburb : sourceAddress.StreetAddress.Suburb;
				case "postal_address_suburb":
					return isCopyPostalAddress ? sourceAddress.StreetAddress.Suburb : sourceAddress.PostalAddress.Suburb;
				case "street_address_state":
					return isCopyStreetAddress ? sourceAddress.PostalAddress.State : sourceAddress.StreetAddress.State;
				case "postal_address_state":
					return isCopyPostalAddress ? sourceAddress.StreetAddress.State : sourceAddress.PostalAddress.State;
				case "street_address_postcode":
					return isCopyStreetAddress ? sourceAddress.PostalAddress.Postcode : sourceAddress.StreetAddress.Postcode;
				case "postal_address_postcode":
					return isCopyPostalAddress ? sourceAddress.StreetAddress.Postcode : sourceAddress.PostalAddress.Postcode;
				case "street_address_country":
					return isCopyStreetAddress ? sourceAddress.PostalAddress.Country : sourceAddress.StreetAddress.Country;
				case "postal_address_country":
					return isCopyPostalAddress ? sourceAddress.StreetAddress.Country : sourceAddress.PostalAddress.Country;
				default:
					// Any other field name is treated as the title of a custom address book field.
					// The definitions are fetched for the session's business unit on every such
					// call.
					var customFieldDefinitions = ServiceLocator.Current.GetInstance<IDataService>()
					                                           .GetCustomFields(CustomFieldLocation.AddressBook,
					                                                     Question.WizardFragment.WizardSession.BusinessUnitGuid);
					
					foreach (var customFieldDefinition in customFieldDefinitions)
					{
						// Titles are compared without regard to case. The first matching
						// definition that also has a value in the address's CustomFields wins.
						if (string.Equals(customFieldDefinition.Title, addressField, StringComparison.OrdinalIgnoreCase))
						{
							//Found Custom field definition, now find field data.
							//If not found, we fall through and return an empty string (consistent with the old engine).
							foreach (var customFieldData in sourceAddress.CustomFields)
							{
								if (customFieldDefinition.Id == customFieldData.CustomFieldId)
								{
									return customFieldData.Value;
								}
							}
						}
					}
					break;
			}

			// Reached when no custom field definition or value matched the requested field.
			return "";
		}

	    internal override string GetValueAsString(bool includeDefaults)
		{
			// Unformatted output keeps the raw value for serialization. A null value is saved as
			// an empty string, and any other value goes through XmlHelper.GetString as text.
			var valueString = OutputValue(false);

			if (valueString == null)
			{
				return string.Empty;
			}

			return XmlHelper.GetString(valueString.ToString());
		}

		internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
		{
            var result = new AddressAnswer();
			// The base helper passes this answer's model, its active and selected flags and a copy
			// of its ActiveConditions to the new instance's CloneInit.
			Clone(result, layoutRepeatParent, parentQuestion);
			return result;
		}
	}
}
