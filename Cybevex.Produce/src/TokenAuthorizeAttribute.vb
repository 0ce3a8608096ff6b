' Web API filter that admits a request only if its Authorization-Token header parses as a GUID
' naming a user session. A missing or unparsable header gets 400, and a session with an empty user
' GUID or a disabled user gets 403. On success it sets HttpContext.Current.User to an identity
' named by the user GUID, with no roles, and leaves Response unset so the action runs.
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Net.Http
Imports System.Net
Imports Cybevex.Controller
Imports System.Security.Principal
Imports Cybevex.Model

Public Class TokenAuthorizeAttribute
    Inherits AuthorizeAttribute

    Public Overrides Sub OnAuthorization(ByVal actionContext As HttpActionContext)

        Dim token As String

        Try
            ' GetValues throws when the header is absent, and the Catch turns that into 400; with
            ' several values only the first is used.
            token = actionContext.Request.Headers.GetValues("Authorization-Token").First()
        Catch
            actionContext.Response = New HttpResponseMessage(System.Net.HttpStatusCode.BadRequest) With {.Content = New StringContent("Missing Authorization-Token")}
            Return
        End Try

        Dim tokenGuid As Guid
        If Not Guid.TryParse(token, tokenGuid) Then
            actionContext.Response = New HttpResponseMessage(System.Net.HttpStatusCode.BadRequest) With {.Content = New StringContent("Invalid Authorization-Token")}
            Return
        End If

        Dim currentUserSession As UserSession = UserSessionController.GetUserSession(tokenGuid)
        ' A session whose UserGuid is empty, or whose user is disabled, is refused with 403 and no principal is set.
        If currentUserSession.UserGuid = Guid.Empty OrElse UserController.GetUser(currentUserSession.UserGuid)?.IsDisabled Then
            actionContext.Response = New HttpResponseMessage(HttpStatusCode.Forbidden) With {.Content = New StringContent("Unauthorized User")}
            Return
        End If

        Dim principal = New GenericPrincipal(New GenericIdentity(currentUserSession.UserGuid.ToString()), Nothing)
        HttpContext.Current.User = principal
    End Sub

End Class
