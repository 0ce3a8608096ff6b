Imports System.Web
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class VariablesController
    Inherits System.Web.Http.ApiController

    Public Function [Get]() As List(Of Variable)
        Dim businessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))

        Dim lst = New List(Of Variable)

        ' The list starts with whatever a new VariableCollection holds, followed by user fields
        ' and then group address fields.
        lst.AddRange(New VariableCollection())

        Dim fields As CustomFieldCollection = CustomFieldController.GetCustomFields(CustomFieldLocation.User, businessUnitGuid)
        For Each cf As CustomField In fields
            ' Each name is the localized user prefix, a space and the field title. The validation
            ' type is passed as an integer.
            lst.Add(New Variable(Resources.Strings.User + " " + cf.Title, CInt(cf.ValidationType)))
        Next

        fields = CustomFieldController.GetCustomFields(CustomFieldLocation.GroupAddress, businessUnitGuid)
        For Each cf As CustomField In fields
            ' Group address fields get the user group prefix instead, in the same form.
            lst.Add(New Variable(Resources.Strings.UserGroup + " " + cf.Title, CInt(cf.ValidationType)))
        Next

        Return lst
    End Function
End Class
