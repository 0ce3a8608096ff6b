Imports System.Configuration
Imports System.Net.Http
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.Http
Imports Cybevex.QAWizard
Imports Cybevex.QAWizard.Design
Imports Microsoft.Owin
Imports Owin

''' <summary>
''' Exposes endpoints marked AllowAnonymous, so a client can call them before signing in, for
''' example to learn which sign-in scheme to present.
''' </summary>
Public Class ConfigController
    Inherits ApiController

    <HttpGet, AllowAnonymous>
    Public Function AuthMode() As String
        ' The mode is read from the system.web/authentication configuration section, so changing
        ' web.config changes the answer without a code change.
        Dim authSection As AuthenticationSection = ConfigurationManager.GetSection("system.web/authentication")
        Dim result = ""
        Dim buIdentifier As Integer = 0

        ' The optional buIdentifier header picks the business unit. Its text is converted to
        ' Integer, and when the header is absent the value stays 0.
        If Me.Request.Headers.Contains("buIdentifier") Then
            buIdentifier = Me.Request.Headers.GetValues("buIdentifier").FirstOrDefault
        End If

        ' Windows authentication returns "account" straight away, without looking at OWIN
        ' middleware or business units.
        If authSection.Mode = AuthenticationMode.Windows Then
            result = "account"

        Else
            ' A registered OpenIdConnect middleware returns "oidc" before any business unit is
            ' looked up, so it wins over that unit's SAML setting.
            For Each authType In HttpContext.Current.GetOwinContext.Authentication.GetAuthenticationTypes
                If authType.AuthenticationType = "OpenIdConnect" Then
                    Return "oidc"
                End If
            Next

            Dim bu As Model.BusinessUnit = Nothing
            ' With no positive identifier, the catalog's first business unit decides. First throws
            ' when the catalog has no business units.
            If buIdentifier > 0 Then
                bu = Controller.BusinessUnitController.IdentifyBusinessUnit(buIdentifier)
            Else
                Dim catalog = New Data.Service.CybevexCatalog
                bu = catalog.BusinessUnits.First
            End If

            ' An unidentified unit (Nothing) falls back to "forms", the same as a unit with SAML
            ' disabled.
            If bu IsNot Nothing AndAlso bu.SamlEnabled Then
                result = "saml"
            Else
                result = "forms"
            End If
        End If

        Return result
    End Function

    <HttpGet, AllowAnonymous>
    Public Function Ping() As Date
        Return Date.UtcNow
    End Function

    <AllowAnonymous>
    Public Function GetUsernameText() As String
        Return Controller.GlobalOptionsController.GetUsernameText(False)
    End Function
End Class
