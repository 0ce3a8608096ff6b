Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports Cybevex.ApiControllers.Common
Imports Cybevex.Auth
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.ExtensionService
Imports Cybevex.Model
Imports Talrarix.Model

Public Class LoginController
    Inherits ApiController

    <HttpGet()>
    <HttpPost()>
    <AllowAnonymous()>
    Public Function CookieToSession() As Cybevex.Model.Apis.LoginResult
        Dim result As Cybevex.Model.Apis.LoginResult
        If HttpContext.Current.Request.Cookies(SessionProperties.CookieName) IsNot Nothing Then
            Dim userGuid As Guid = Talrarix.MvcControllers.UserSettings.UserGuid
            If userGuid <> Guid.Empty Then
                Dim user = UserController.GetUser(userGuid)
                If user.IsDisabled Then
                    Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {.Content = New StringContent("Account is disabled")})
                End If
                If Talrarix.MvcControllers.UserSettings.HasAccess(user.UserGuid, Permissions.Console) = False Then
                    Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {.Content = New StringContent("Account is forbidden")})
                End If
                Dim us As New UserSession
                us.SessionGuid = GeneralFunctions.GenerateCryptoGuid
                us.UserGuid = userGuid
                us.ModifiedDateUtc = DateTime.UtcNow
                UserSessionController.Update(us)

                result = New Cybevex.Model.Apis.LoginResult With {.AuthorizationToken = us.SessionGuid.ToString, .UserGuid = userGuid, .UserName = user.Username}
            Else
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Unauthorized))
            End If
        Else
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Unauthorized))
        End If

        Return result
    End Function

    <HttpGet()>
    <AllowAnonymous()>
    Public Function AuthMode() As String
        If CType(System.Configuration.ConfigurationManager.GetSection("system.web/authentication"), System.Web.Configuration.AuthenticationSection).Mode = System.Web.Configuration.AuthenticationMode.Windows Then
            Return "windows"
        Else
            Return "forms"
        End If
    End Function

    <HttpPost()>
    <AllowAnonymous()>
    Public Async Function Login(account As Talrarix.Model.Apis.Login) As Threading.Tasks.Task(Of LoginResult)
        Dim u As Cybevex.Model.User
        Dim us As UserSession = New UserSession
        Dim result As New LoginResult

        If Me.Request.Headers.Contains("Authorization-Token") = False Then
            If UserSettings.IsLoggedIn Then
                u = UserController.GetUser(UserSettings.UserGuid)
            Else
                account.UserName = Cybevex.ExtensionService.ExtensionService.ActiveFormsIdentityExtension.FormatUserName(account.UserName)
                If Await Cybevex.ExtensionService.ExtensionService.ActiveFormsIdentityExtension.ValidateUserAsync(account.UserName, account.Password) = True Then
                    ' Load user from database
                    u = UserController.FindUserByUsername(account.UserName)
                Else
                    Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Unauthorized) With {.Content = New StringContent("User Name or Password is invalid.")})
                End If
            End If

            If u.IsDisabled Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {.Content = New StringContent("Account is disabled")})
            End If

            If Talrarix.MvcControllers.UserSettings.HasAccess(u.UserGuid, Permissions.Console) = False Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {.Content = New StringContent("Account is forbidden")})
            End If

            us.SessionGuid = GeneralFunctions.GenerateCryptoGuid
            us.UserGuid = u.UserGuid
            us.ModifiedDateUtc = DateTime.UtcNow
            UserSessionController.Update(us)
        Else
            Dim sessionId As String = Me.Request.Headers.GetValues("Authorization-Token").First
            ' Load user from session
            Dim sessionGuid As Guid
            If Not Guid.TryParse(sessionId, sessionGuid) Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {.Content = New StringContent("Invalid session id")})
            End If
            us = UserSessionController.GetUserSession(sessionGuid)
            If us.UserGuid = Guid.Empty Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {.Content = New StringContent("Invalid session id")})
            End If

            If Talrarix.MvcControllers.UserSettings.HasAccess(us.UserGuid, Permissions.Console) = False Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {.Content = New StringContent("Account is forbidden")})
            End If

            u = UserController.GetUser(us.UserGuid)
            If u.IsDisabled Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {.Content = New StringContent("Account is disabled")})
            End If
        End If
        result.SessionID = us.SessionGuid
        result.UserId = u.UserId
        result.UserGuid = u.UserGuid
        result.BusinessUnitGuid = u.BusinessUnitGuid
        result.UserName = u.Username

        Return result
    End Function

End Class
