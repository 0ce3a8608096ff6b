' Adds a design-permission check on top of the token check. The base runs first; only when it has
' set no response is the user's design access tested, and a user without it gets 403.
Imports System.Net.Http
Imports System.Web

Public Class DesignPermissionsAttribute
    Inherits TokenAuthorizeAttribute

    Public Overrides Sub OnAuthorization(actionContext As System.Web.Http.Controllers.HttpActionContext)
        MyBase.OnAuthorization(actionContext)

        If actionContext.Response IsNot Nothing Then
            Exit Sub
        End If

        If Not Talrarix.MvcControllers.UserSettings.HasAccess(HttpContext.Current.User.UserGuid, Model.Permissions.Design) Then
            actionContext.Response = New System.Net.Http.HttpResponseMessage(Net.HttpStatusCode.Forbidden) With
                {
                    .Content = New StringContent("Unauthorized User")
                }
        End If

    End Sub
End Class
