/*
 * Builds the view model for an address question. It starts with an empty address book list.
 * Through the service locator's data service it loads the custom fields defined for the address
 * book in the session's business unit, and wraps each one as a CustomFieldViewModel tied to this
 * question.
 */
using System.Collections.Generic;
using System.Linq;
using Cybevex.Model;
using Cybevex.QAWizard;
using IDataService = Cybevex.QAWizard.Design.IDataService;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.ViewModel.Core
{
    public class AddressQuestionViewModel : QuestionViewModel<AddressQuestion>
    {
        public bool IsExistingAddress { get; set; }
        public bool ShowExistingAddress { get; set; }
        public List<SelectListItem> AddressBook { get; set; }
        public List<CustomFieldViewModel> CustomFields { get; set; }

        public AddressQuestionViewModel(AddressQuestion model)
            : base(model)
        {
            AddressBook = new List<SelectListItem>();

            // The question's id is passed to every custom field view model, which builds its own
            // prefix from it.
            var fieldId = IdHelper.IdFor(model);

            var businessUnitGuid = model.WizardFragment.WizardSession.BusinessUnitGuid;
            CustomFields = ServiceLocator.Current.GetInstance<IDataService>()
                .GetCustomFields(CustomFieldLocation.AddressBook, businessUnitGuid)
                .Cast<CustomField>()
                .Select(cf => new CustomFieldViewModel(model, cf, businessUnitGuid, fieldId))
                .ToList();
        }
    }
}
