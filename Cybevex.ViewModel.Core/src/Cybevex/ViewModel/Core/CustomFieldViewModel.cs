/*
 * Holds one custom field of an address question for display. Title, validation type, id and
 * editability come from the field definition and the question. The value is looked up among the
 * selected address's stored custom field values.
 */
using System;
using Cybevex.Model;
using Cybevex.QAWizard;

namespace Cybevex.ViewModel.Core
{
    public class CustomFieldViewModel
    {
        public string Title { get; set; }
        public string Value { get; set; }
        public ValidationType ValidationType { get; set; }
        public int Id { get; set; }
        public string Prefix { get; set; }
        public Guid BusinessUnitGuid
        {
            get;
            set;
        }

        public bool IsEditable
        {
            get;
            set;
        }

        public CustomFieldViewModel(AddressQuestion questionModel, CustomField cf, Guid businessUnitGuid, string idFor)
        {
            Title = cf.Title;
            ValidationType = cf.ValidationType;
            Id = cf.Id;
            // For example, an idFor of "Q1" and a field id of 7 give the prefix "Q1_C7".
            Prefix = idFor + "_C" + cf.Id;
            BusinessUnitGuid = businessUnitGuid;
            IsEditable = questionModel.IsEditable;

            // The first stored value whose CustomFieldId matches is used and the loop stops. With
            // no match, Value stays null.
            foreach (AddressCustomField cfValue in questionModel.SelectedAddress.CustomFields)
            {
                if (cf.Id == cfValue.CustomFieldId)
                {
                    if (ValidationType == ValidationType.DateType)
                    {
                        if (string.IsNullOrEmpty(cfValue.Value))
                        {
                            Value = "";
                        }
                        else
                        {
                            DateTime date;
                            // Date values are parsed with the invariant culture, assuming local
                            // time, and redisplayed as a short date in the current culture. Text
                            // that does not parse is kept as stored, and an empty stored value
                            // becomes an empty string.
                            if (DateTime.TryParse(cfValue.Value, System.Globalization.CultureInfo.InvariantCulture,
                                                  System.Globalization.DateTimeStyles.AssumeLocal, out date))
                            {
                                Value = date.ToString("d");
                            }
                            else
                            {
                                Value = cfValue.Value;
                            }
                        }
                    }
                    else
                    {
                        Value = cfValue.Value;
                    }
                    break;
                }
            }
        }
    }
}
