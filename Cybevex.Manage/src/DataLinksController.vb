Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.ExtensionService
Imports Cybevex.Model

<DesignPermissions>
Public Class DataLinksController
    Inherits ApiController

    Public Function [Get](dataObjectTypeGuid As Guid) As List(Of LinkType)
        Dim userBusinessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(System.Web.HttpContext.Current.User.UserGuid)
        ' Links always come from the "Talrarix" datasource for the caller's business unit,
        ' whatever provider the data object itself uses.
        Dim datasource = ExtensionService.ExtensionService.GetDatasource("Talrarix", userBusinessUnitGuid)
        Return datasource.GetLinkList(dataObjectTypeGuid)
    End Function

End Class
