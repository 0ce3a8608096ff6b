Imports Cybevex.Common
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.DataObjects
Imports Cybevex.Model
Imports Cybevex.Model.Apis

Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Talrarix.MvcControllers

Public Class LoginController
    Inherits ApiController

#Region "AccountLogin"
    ''' <summary>
    ''' Logs in via the .Net Membership provider using context identity
    ''' </summary>
    ''' <remarks>I only expect this method to be called from MvcControllers.AccountController.ExternalApplicationRedirect</remarks>
    <HttpGet()>
    <HttpPost()>
    <AllowAnonymous()>
    Public Function AccountLogin() As Model.Apis.LoginResult
        If Talrarix.MvcControllers.UserSettings.IsLoggedIn Then
            Dim user = UserController.GetUser(Talrarix.MvcControllers.UserSettings.UserGuid)
            If Not HasAppAccess(Request, user.BusinessUnitGuid, user.UserId) Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden))
            End If

            If user.IsDisabled Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {
                                                .Content = New StringContent("Account is disabled")
                                                })
            End If

            Dim session As New Model.UserSession

            ' The new random session guid becomes the Authorization-Token for later calls.
            ' CookieToSession and FormsLogin create sessions the same way.
            session.SessionGuid = GeneralFunctions.GenerateCryptoGuid
            session.UserGuid = user.UserGuid
            session.ModifiedDateUtc = DateTime.UtcNow
            UserSessionController.Update(session)

            Return New Model.Apis.LoginResult With {.AuthorizationToken = session.SessionGuid.ToString, .UserGuid = user.UserGuid, .UserName = user.Username, .ProduceVersion = ProduceVersion()}
        End If

        ' Reached when no MVC sign-in is present.
        Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.MethodNotAllowed))
    End Function
#End Region

#Region "Token Login"
    ''' <summary>
    ''' Logs in via the .Net Membership provider.
    ''' A Token brings it here.
    ''' Otherwise a roundtime is undertaken through SamlRedirect and CookieToSession
    ''' </summary>
    <HttpGet()>
    <HttpPost()>
    <TokenAuthorize()>
    <AllowAnonymous()>
    Public Function TokenLogin() As Model.Apis.LoginResult
        Dim result As New Model.Apis.LoginResult
        Dim user = UserController.GetUser(System.Web.HttpContext.Current.User.UserGuid())

        ' The token returned is the one the caller sent, and no new session is created.
        ' GetValues throws if the header is absent.
        result.AuthorizationToken = Request.Headers.GetValues("Authorization-Token").First
        result.UserGuid = user.UserGuid
        result.UserName = user.Username
        result.ProduceVersion = ProduceVersion()

        If Not HasAppAccess(Request, user.BusinessUnitGuid, user.UserId) Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden))
        End If
        Return result
    End Function
#End Region

#Region "SAML to Cookie to Session"
    ''' <summary>
    ''' If SAML is enabled, initiates the SAML workflow by redirecting to the SamlLogin view (which JS path to further to MVC)
    ''' </summary>
    <HttpGet()>
    <HttpPost()>
    <AllowAnonymous()>
    Public Function SamlRedirect(buIdentifier As String) As HttpResponseMessage
        Dim businessUnit As BusinessUnit = Nothing

        If Not String.IsNullOrEmpty(buIdentifier) Then
            ' CInt throws on a non-numeric identifier. An empty identifier falls back to the
            ' first business unit in the catalog.
            businessUnit = BusinessUnitController.IdentifyBusinessUnit(CInt(buIdentifier))
        Else
            businessUnit = (From bu In (New Data.Service.CybevexCatalog()).BusinessUnits).First
        End If
        If businessUnit.SamlEnabled Then
            'build the MvcControllers.AccountController.Login method to handle this URL
            Dim targetUrl = Url.Route("ApiAction", New With {Key .controller = "Login", .action = "CookieToSession"})
            Dim targetUriAbsolute = (New Uri(Request.RequestUri, targetUrl)).AbsoluteUri
            Dim response As New HttpResponseMessage(HttpStatusCode.Found)
            ' The Location is resolved against the request URI, three levels up, to
            ' Account/SamlLogin. ReturnURL points back to CookieToSession so the sign-in
            ' cookie can be exchanged for a session.
            response.Headers.Location = New Uri(Request.RequestUri, "../../../Account/SamlLogin?BusinessUnitGuid=" & businessUnit.BusinessUnitGuid.ToString & "&ReturnURL=" & targetUriAbsolute)
            Return response
        End If

        ' A business unit without SAML enabled gets 405.
        Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.MethodNotAllowed))
    End Function

    ''' <summary>
    ''' Completes the second part of a SAML and session cookie protected login via a GET from the remote site.
    ''' First step is an ajax into SamlRedirect, which redirects to JS path, which triggers ASP.NET MVC which leads back to this method through a standard http call.
    ''' </summary>
    <HttpGet()>
    <HttpPost()>
    <AllowAnonymous()>
    Public Function CookieToSession() As Model.Apis.LoginResult
        Dim userguid = Talrarix.MvcControllers.UserSettings.UserGuid
        ' Guid.Empty means no cookie sign-in arrived, so the response is 401.
        If userguid <> Guid.Empty Then
            Dim user = UserController.GetUser(userguid)
            If Not HasAppAccess(Request, user.BusinessUnitGuid, user.UserId) Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden))
            End If

            If user.IsDisabled Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {
                                                .Content = New StringContent("Account is disabled")
                                                })
            End If

            Dim session As New Model.UserSession

            session.SessionGuid = GeneralFunctions.GenerateCryptoGuid
            session.UserGuid = userguid
            session.ModifiedDateUtc = DateTime.UtcNow
            UserSessionController.Update(session)
            Return New Model.Apis.LoginResult With {.AuthorizationToken = session.SessionGuid.ToString, .UserGuid = userguid, .UserName = user.Username, .ProduceVersion = ProduceVersion()}
        Else
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Unauthorized))
        End If
    End Function
#End Region

    ''' <summary>
    ''' Check if the user can use app services for matched business unit and user Id
    ''' </summary>
    Private Function HasAppAccess(request As HttpRequestMessage, businessUnitGuid As Guid, userId As Integer) As Boolean
        If request.Headers.Contains("Requester") Then
            Dim headerValue As String = request.Headers.GetValues("Requester").FirstOrDefault()
            ' Only these three Requester values can pass. A missing header or any other value
            ' returns False, so every login path answers 403 to such requests.
            If headerValue = "WinApp" Or headerValue = "iPadApp" Or headerValue = "AndroidApp" Then
                Dim mobileGroup = Controller.GroupController.GetGroups(businessUnitGuid).FirstOrDefault(
                            Function(g) g.IsSystemGroup AndAlso g.Name.Equals("Mobile App Users", StringComparison.Ordinal))

                If mobileGroup Is Nothing Then Return False

                'do not use the app if mobileGroup users count exceeds the NumAppUsersAllowed
                Dim mobileUsers As Integer = LicenseController.GetLicense(businessUnitGuid).NumAppUsersAllowed
                ' Integer.MaxValue means no limit. The whole group's count is compared with >,
                ' so with a limit of 5 and 6 members, every app login in that business unit
                ' fails, existing members included.
                If mobileUsers <> Integer.MaxValue AndAlso
                        UserController.GetUsersCount(businessUnitGuid, mobileGroup.GroupId, "", "", "", 1) > mobileUsers Then
                    Return False
                End If

                Dim userObject As New DataObjects.User("", "")
                userObject.Load(userId, DataMemberBase.IDTypeEnum.typeUserID)

                ' Membership is matched on the group id as a string.
                Return userObject.UserGroups.Contains(mobileGroup.GroupId.ToString)
            End If
        End If
        Return False
    End Function

    Private Function ProduceVersion() As String
        Try
            Return Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileVersion
        Catch ex As Exception

        End Try
        ' Returned when the assembly's file version cannot be read.
        Return "0.0.0"
    End Function

    ''' <summary>
    ''' Logs in via the .Net Membership provider.
    ''' Loaded directly from WinApp login and through SamlRedirectr redirect to JS path into ASP.NET MVC
    ''' </summary>
    <HttpPostOrRedirect()>
    <AllowAnonymous()>
    Public Async Function FormsLogin(login As Talrarix.Model.Apis.Login) As Task(Of Model.Apis.LoginResult)
        Dim validated = Await ExtensionService.ExtensionService.ActiveFormsIdentityExtension().ValidateUserAsync(login.UserName, login.Password)
        If validated Then
            ' The user is looked up only after the credentials validate. Bad credentials get
            ' 401 below without a lookup.
            Dim user = UserController.FindUserByUsername(login.UserName)

            ' Access is checked before the disabled flag, so a disabled user without app
            ' access gets "Not licensed".
            If Not HasAppAccess(Request, user.BusinessUnitGuid, user.UserId) Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {
                                                .Content = New StringContent("Not licensed")
                                                })
            ElseIf user.IsDisabled Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden) With {
                                                .Content = New StringContent("Account is disabled")
                                                })
            End If

            Dim session As New Model.UserSession

            session.SessionGuid = GeneralFunctions.GenerateCryptoGuid
            session.UserGuid = user.UserGuid
            session.ModifiedDateUtc = DateTime.UtcNow
            UserSessionController.Update(session)

            Return New Model.Apis.LoginResult() With {.AuthorizationToken = session.SessionGuid.ToString, .UserGuid = user.UserGuid, .UserName = user.Username, .ProduceVersion = ProduceVersion()}
        Else
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Unauthorized))
        End If
    End Function

End Class
