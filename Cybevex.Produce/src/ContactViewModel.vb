' Pairs an address book contact with its custom field view models, which start as an empty list.
Imports Cybevex.Model
Imports System.Web.Mvc

Public Class ContactViewModel
    Public Property Contact As AddressBookItem
    Public Property CustomFields As New List(Of Talrarix.MvcControllers.ContactCustomFieldViewModel)
End Class
