Imports System.Web
Imports Talrarix.Model.Apis
Imports Cybevex.Common.Web

<DesignPermissions>
Public Class ResponseMetadataController
    Inherits System.Web.Http.ApiController

    Public Function [Get]() As List(Of ResponseMetadataField)
        Dim businessUnit = Cybevex.Controller.BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))
        ' Maps the business unit's response metadata fields to DTOs holding only each field's guid
        ' and name; other properties are not returned.
        Return Cybevex.Controller.ResponseMetadataController.GetResponseMetadataFields(businessUnit) _
                .Select(Function(ds) New ResponseMetadataField() With {.ResponseMetadataFieldGuid = ds.ResponseMetadataFieldGuid, .Name = ds.Name }).ToList()
    End Function
End Class
