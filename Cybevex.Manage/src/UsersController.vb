Imports System.Web
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class UsersController
    Inherits System.Web.Http.ApiController

    Public Function [Get]() As List(Of SearchResults)
        Dim businessUnit = BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))
        'Convert to something we can serialize

        'Return only the users whose guest variable is false
        Return UserController.GetUsers(businessUnit, 0, "", "", "", 1) _
            .Where(Function(u) Not u.IsGuest AndAlso Not u.IsTemporaryUser) _
            .OrderBy(Function(u) u.Username) _
            .Select(Function(u) New SearchResults() With {.Id = u.UserGuid, .Name = u.Username }).ToList()
    End Function
End Class
