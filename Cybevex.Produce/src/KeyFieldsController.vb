Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

''' <summary>
''' These controllers map model records onto API types, copying only the properties listed.
''' AsQueryable wraps an in-memory list, so any query applied by the caller runs in memory, not
''' against storage.
''' </summary>
<TokenAuthorize()>
Public Class KeyFieldsController
    Inherits ApiController

    ''' <summary>
    ''' Returns every key field of the given data object, including fields that are not for display
    ''' or not required in a filter.
    ''' </summary>
    Public Function [Get](dataObjectGuid As Guid) As IQueryable(Of Talrarix.Model.Apis.KeyField)
        Dim keyFields As List(Of KeyField) = KeyFieldController.GetKeyFields(dataObjectGuid)
        Return keyFields.[Select](Function(keyField) New Talrarix.Model.Apis.KeyField() With {
                              .DisplayName = keyField.DisplayName,
                              .IsDisplay = keyField.IsDisplay,
                              .IsRequiredInFilter = keyField.IsRequiredInFilter,
                              .KeyFieldId = keyField.KeyFieldId,
                              .Name = keyField.Name
                              }).AsQueryable()
    End Function
End Class

<TokenAuthorize()>
Public Class DisplayFieldsController
    Inherits ApiController

    ''' <summary>
    ''' Display fields expose only DisplayName and Name; any other model properties are left out.
    ''' </summary>
    Public Function [Get](dataObjectGuid As Guid) As IQueryable(Of Talrarix.Model.Apis.DisplayField)
        Dim displayFields As List(Of DisplayField) = DisplayFieldController.GetDisplayFields(dataObjectGuid)
        Return displayFields.[Select](Function(displayField) New Talrarix.Model.Apis.DisplayField() With {
                              .DisplayName = displayField.DisplayName,
                              .Name = displayField.Name
                              }).AsQueryable()
    End Function
End Class

<TokenAuthorize()>
Public Class RequiredKeyFieldsController
    Inherits ApiController

    ''' <summary>
    ''' The mapping is the same as in KeyFieldsController, but the source is GetRequiredKeyFields,
    ''' so only required key fields are returned.
    ''' </summary>
    Public Function [Get](dataObjectGuid As Guid) As IQueryable(Of Talrarix.Model.Apis.KeyField)
        Dim keyFields As List(Of KeyField) = KeyFieldController.GetRequiredKeyFields(dataObjectGuid)
        Return keyFields.[Select](Function(keyField) New Talrarix.Model.Apis.KeyField() With {
                              .DisplayName = keyField.DisplayName,
                              .IsDisplay = keyField.IsDisplay,
                              .IsRequiredInFilter = keyField.IsRequiredInFilter,
                              .KeyFieldId = keyField.KeyFieldId,
                              .Name = keyField.Name
                              }).AsQueryable()
    End Function
End Class

<TokenAuthorize()>
Public Class CustomFieldsController
    Inherits ApiController

    Public Function [Get]() As IQueryable(Of Talrarix.Model.Apis.CustomField)
        ' The user comes from the current principal's UserGuid. The user's business unit then
        ' scopes the custom fields, taken from all locations.
        Dim user = UserController.GetUser(System.Web.HttpContext.Current.User.UserGuid())
        Dim customFields = CustomFieldController.GetCustomFields(Model.CustomFieldLocation.All, user.BusinessUnitGuid)

        ' The model's Id is exposed as CustomFieldId.
        Return customFields.[Select](Function([field]) New Talrarix.Model.Apis.CustomField() With {
        .CustomFieldId = [field].Id,
        .FieldLength = [field].FieldLength,
        .Location = [field].Location,
        .Title = [field].Title,
        .ValidationType = [field].ValidationType
        }).AsQueryable()
    End Function
End Class
