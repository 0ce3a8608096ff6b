' Returns as JSON up to 100 non-temporary users of the current business unit whose first and last
' names contain the given text. Results are sorted by last name, then first name, and can be
' narrowed to one group. Names are HTML-encoded before they are returned.
Imports System.Web.Mvc
Imports Cybevex.Data.Service
Imports Cybevex.QAWizard
Imports Microsoft.Security.Application

<Authorize>
Public Class SearchController
    Inherits System.Web.Mvc.Controller

    <ValidateInput(False)>
    <HttpPostOrRedirect>
    Function Users(group As Guid?, first As String, last As String) As JsonResult
        Dim query = From u In (New UserService().GetUsersAi(Talrarix.MvcControllers.UserSettings.BusinessUnit))
                    Where u.FirstName.Contains(first) And u.LastName.Contains(last) And u.IsTemporaryUser = False
                    Order By u.LastName, u.FirstName

        ' A missing group or Guid.Empty applies no group filter.
        If group.HasValue AndAlso group.Value <> Guid.Empty Then
            query = From u In query Where u.Groups.Any(Function(g) g.GroupGuid = group.Value)
        End If

        ' The limit is applied after sorting, so the result holds the first 100 users by name.
        Dim results = query.Take(100).Select(Function(u) New With {.Id = u.UserGuid, .IsGuest = u.IsGuest, .first = u.FirstName, .last = u.LastName}).ToList()

        ' Properties of VB anonymous types declared without Key can be set, so the names are
        ' encoded in place.
        For Each result In results
            result.first = Encoder.HtmlEncode(result.first)
            result.last = Encoder.HtmlEncode(result.last)
        Next

        Return Json(results)
    End Function

End Class
