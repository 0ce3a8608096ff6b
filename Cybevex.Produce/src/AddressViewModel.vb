' Builds an address question's display state once, in the constructor: the user's address book as
' dropdown items, the preselected entry, whether existing addresses are offered, and the
' address-book custom fields for the current business unit.
Imports System.Web.Mvc
Imports SelectListItem = System.Web.Mvc.SelectListItem
Imports Talrarix.MvcControllers
Imports Cybevex.QAWizard
Imports Cybevex.ViewModel.Core

Public Class AddressViewModel
    Inherits QuestionViewModel(Of AddressQuestion)

    Public Sub New(questionModel As AddressQuestion)
        MyBase.New(questionModel)

        ' Guests get no option to pick an existing address.
        ShowExistingAddress = Not UserSettings.IsGuest

        Dim lstAddressBook = Controller.AddressController.GetAddressBook(UserSettings.UserId, False)
        AddressBook = lstAddressBook.Select(Function(address) New SelectListItem() With {.Text = address.FullName, .Value = address.AddressId.ToString}).ToList()
        If questionModel.SelectedAddressBookItem <> 0 Then
            ' SelectedAddressBookItem is 1-based and 0 means none, so 3 selects AddressBook(2). A
            ' value past the end of the list selects nothing but still marks the address as
            ' existing.
            If questionModel.SelectedAddressBookItem <= AddressBook.Count Then
                AddressBook(questionModel.SelectedAddressBookItem - 1).Selected = True
            End If
            IsExistingAddress = True
        End If

        'Custom fields
        Dim customFieldContName = ControlHtmlHelper.IdFor(questionModel, Nothing)
        Dim businessUnit = UserSettings.BusinessUnit
        ' Each custom field is wrapped with the question and a container name derived from the
        ' question's id.
        Dim cfs = Controller.CustomFieldController.GetCustomFields(Model.CustomFieldLocation.AddressBook, businessUnit)
        CustomFields = cfs.Select(Function(cf) New CustomFieldViewModel(questionModel, cf, businessUnit, customFieldContName)).ToList
    End Sub

    Public Property AddressBook As List(Of SelectListItem)
    Public Property IsExistingAddress As Boolean
    Public Property ShowExistingAddress As Boolean
    Public Property CustomFields As List(Of CustomFieldViewModel)
End Class
