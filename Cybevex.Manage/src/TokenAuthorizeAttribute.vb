' Authenticates Web API calls by a session token sent in the Authorization-Token header. The
' header is parsed as a Guid and the session for it is loaded. A session without a user, or with a
' disabled user, ends the request with 403, and a missing or malformed header gives 400, each with
' a short message. On success HttpContext.Current.User becomes a principal named by the user Guid,
' with no roles.
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Controller

Public Class TokenAuthorizeAttribute
    Inherits AuthorizeAttribute

    Public Overrides Sub OnAuthorization(actionContext As System.Web.Http.Controllers.HttpActionContext)
        Dim tokenString As String
        Try
            ' GetValues throws when the header is absent, and the catch turns that into 400; when
            ' there are several values, only the first is used.
            tokenString = actionContext.Request.Headers.GetValues("Authorization-Token").First()
        Catch
            actionContext.Response = New System.Net.Http.HttpResponseMessage(Net.HttpStatusCode.BadRequest) With
                {
                    .Content = New StringContent("Missing Authorization-Token")
                }
            Exit Sub
        End Try

        Dim tokenGuid As Guid
        If Not Guid.TryParse(tokenString, tokenGuid) Then
            actionContext.Response = New System.Net.Http.HttpResponseMessage(Net.HttpStatusCode.BadRequest) With
                {
                    .Content = New StringContent("Invalid Authorization-Token")
                }
            Exit Sub
        End If
        Dim session As Model.UserSession = UserSessionController.GetUserSession(tokenGuid)

        ' A session without a user, or whose user is disabled, is answered with 403.
        If session.UserGuid = Guid.Empty OrElse UserController.GetUser(session.UserGuid)?.IsDisabled Then
            actionContext.Response = New System.Net.Http.HttpResponseMessage(Net.HttpStatusCode.Forbidden) With
                {
                    .Content = New StringContent("Unauthorized User")
                }
            Exit Sub
        End If

        Dim principal = New System.Security.Principal.GenericPrincipal(
            New System.Security.Principal.GenericIdentity(session.UserGuid.ToString()),
            Nothing)
        HttpContext.Current.User = principal
    End Sub
End Class
