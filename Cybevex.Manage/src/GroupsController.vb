Imports System.Web
Imports Cybevex.Common.Web
Imports Cybevex.Model

''' <summary>
''' Lists the groups of the caller's business unit for a picker.
''' </summary>
<DesignPermissions>
Public Class GroupsController
    Inherits System.Web.Http.ApiController

    Public Function [Get]() As List(Of SearchResults)
        Dim businessUnit = Cybevex.Controller.BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))
        'Convert to something we can serialize
        Return Cybevex.Controller.GroupController.GetGroups(businessUnit) _
            .OrderBy(Function(g) g.Name) _
            .Select(Function(g) New SearchResults() With {.Id = g.GroupGuid, .Name = g.Name }).ToList()
    End Function
End Class
