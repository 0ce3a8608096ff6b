Imports Cybevex.Auth
Imports Cybevex.Controller
Imports Talrarix.Model.Apis
Imports System.Security.Claims
Imports System.Web

''' <summary>
''' Returns a Settings object for the token-authorized caller. It looks up the user from the request
''' principal and reads the optional-fields, comments-purge and skin options for that user's
''' business unit. It also reports the httpRuntime maxRequestLength, which stays 0 when that
''' configuration section cannot be read.
''' </summary>
<TokenAuthorize()>
Public Class SettingsController
    Inherits System.Web.Http.ApiController

    Public Function [Get]() As Settings
        Dim user = UserController.GetUser(UserGuid(HttpContext.Current.User))

        Dim maxSizeSetting As Integer = 0
        Dim httpRuntimeSection = TryCast(System.Configuration.ConfigurationManager.GetSection("system.web/httpRuntime"), System.Web.Configuration.HttpRuntimeSection)
        If httpRuntimeSection IsNot Nothing Then
            maxSizeSetting = httpRuntimeSection.MaxRequestLength
        End If

        Return New Settings With {
            .ShowOptional = GlobalOptionsController.GetShowOptional(user.BusinessUnitGuid, False),
            .EnableCommentsPurge = GlobalOptionsController.GetEnableCommentsPurge(user.BusinessUnitGuid, False),
            .Skin = SkinController.GetTenantSkin(user.BusinessUnitGuid, False),
            .MaximumContentLength = maxSizeSetting
        }
    End Function
End Class
