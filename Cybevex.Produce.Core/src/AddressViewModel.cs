/*
 * Builds the address question's view state: it lets non-guest users see saved addresses, loads the
 * session user's address book as select-list items (full name as text, address id as value), and
 * preselects the stored choice.
 */
using System;
using System.Linq;
using Talrarix.MvcControllers;
using Cybevex.Controller;
using Cybevex.QAWizard;
using Cybevex.ViewModel.Core;

namespace Cybevex.Produce
{
    public class AddressViewModel : AddressQuestionViewModel
    {
        public AddressViewModel(AddressQuestion questionModel)
            : base(questionModel)
        {
            ShowExistingAddress = !UserSettings.IsGuest;
            AddressBook = AddressController.GetAddressBook(questionModel.WizardFragment.WizardSession.UserID).Select(address =>
                new SelectListItem
                {
                    Text = address.FullName,
                    Value = address.AddressId.ToString()
                }).ToList();
            if (questionModel.SelectedAddressBookItem > 0)
            {
                if (questionModel.SelectedAddressBookItem <= AddressBook.Count)
                {
                    // SelectedAddressBookItem is one-based, so a value of 3 marks AddressBook[2];
                    // a value above the list count marks nothing but still sets IsExistingAddress.
                    AddressBook[questionModel.SelectedAddressBookItem - 1].Selected = true;
                }
                IsExistingAddress = true;
            }
        }
    }
}
