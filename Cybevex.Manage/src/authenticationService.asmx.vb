Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.ExtensionService
Imports Cybevex.Model
Imports Talrarix.Model

''' <summary>
''' Summary description for authenticationService
''' </summary>
<System.Web.Services.WebService(Namespace:="http://services.cybevex.com/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class AuthenticationService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Login uses the absence of this header to choose between signing in and resuming an existing
    ''' session.
    ''' </summary>
    Private m_SessionHeader As SessionHeader
    Public Property SessionHeader() As SessionHeader
        Get
            Return m_SessionHeader
        End Get
        Set(ByVal value As SessionHeader)
            m_SessionHeader = value
        End Set
    End Property

    ''' <summary>
    ''' User login
    ''' </summary>
    ''' <param name="userName">User Name for User</param>
    ''' <param name="password">Password for User</param>
    ''' <returns>Returns Session ID</returns>
    <WebMethod()>
    <SoapHeader("SessionHeader", Direction:=SoapHeaderDirection.In)>
    Public Function Login(ByVal userName As String, ByVal password As String) As Cybevex.Model.LoginResult
        Dim usr As New Cybevex.Model.User
        Dim us As Cybevex.Model.UserSession = New Cybevex.Model.UserSession
        Dim result As New Cybevex.Model.LoginResult

        ' With no header, the current request's already-authenticated user is reused if there is
        ' one; otherwise the supplied user name and password are checked.
        If m_SessionHeader Is Nothing Then
            If Cybevex.ApiControllers.Common.UserSettings.IsLoggedIn Then
                usr = UserController.GetUser(Cybevex.ApiControllers.Common.UserSettings.UserGuid)
            Else
                ' The name is normalized by the identity extension first, so validation and the
                ' database lookup both use the same form.
                userName = Cybevex.ExtensionService.ExtensionService.ActiveFormsIdentityExtension.FormatUserName(userName)
                ' The asynchronous validation is run synchronously because the web method itself
                ' is synchronous.
                If AsyncHelper.RunSync(Function() Cybevex.ExtensionService.ExtensionService.ActiveFormsIdentityExtension.ValidateUserAsync(userName, password)) = True Then
                    ' Load user from database
                    usr = UserController.FindUserByUsername(userName)
                Else
                    Throw New ArgumentException("User Name or Password is invalid.")
                End If
            End If

            ' Both the reused user and the credential-validated user pass through this check
            ' before any session is created.
            If usr.IsDisabled Then
                Throw New ArgumentException("Account is disabled")
            End If

            ' Only requests whose Requester header equals "Design" must also hold the Console
            ' permission; other callers skip this check.
            If HttpContext.Current.Request.Headers.Get("Requester") IsNot Nothing AndAlso HttpContext.Current.Request.Headers.Get("Requester") = "Design" Then
                Dim accessPermissions As List(Of String) = Talrarix.MvcControllers.UserSettings.GetAccessPermissions(usr.UserGuid)
                If accessPermissions.Contains(Permissions.Console.ToString) = False Then
                    Throw New ArgumentException("Invalid user")
                End If
            End If

            ' A new session record is saved with a cryptographically generated Guid, and that Guid
            ' is what clients later send back as SessionId.
            us.SessionGuid = GeneralFunctions.GenerateCryptoGuid
            us.UserGuid = usr.UserGuid
            us.ModifiedDateUtc = DateTime.UtcNow
            UserSessionController.Update(us)
        Else
            ' Load user from session
            us = UserSessionController.GetUserSession(m_SessionHeader.SessionId)
            ' An existing session is resumed as it is, without creating a new record; an empty
            ' UserGuid marks it as unknown.
            If us.UserGuid = Guid.Empty Then
                Throw New ArgumentException("Invalid session id")
            End If

            usr = UserController.GetUser(us.UserGuid)
        End If

        ' Get users licensed modules
        Dim bunitGuid As Guid = usr.BusinessUnitGuid
        ' Licensed modules come from the license of the user's business unit.
        For Each module1 As Cybevex.Model.CybevexModule In LicenseController.GetLicense(bunitGuid).Modules
            result.Modules.Add(module1)
        Next

        result.SessionID = us.SessionGuid
        result.UserId = usr.UserId
        result.UserGuid = usr.UserGuid
        result.BusinessUnitGuid = usr.BusinessUnitGuid
        result.UserName = usr.Username

        Return result
    End Function

    <WebMethod()>
    Public Function AuthMode() As String
        ' Only the Windows mode is reported as "windows"; every other configured mode is reported
        ' as "forms".
        If CType(System.Configuration.ConfigurationManager.GetSection("system.web/authentication"), System.Web.Configuration.AuthenticationSection).Mode = System.Web.Configuration.AuthenticationMode.Windows Then
            Return "windows"
        Else
            Return "forms"
        End If
    End Function
End Class
