' Returns the CSS styles of the caller's business unit, filtered by the appliesTo value, both
' passed to the web CSS style controller.
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class WebCssStylesController
    Inherits ApiController

    Public Function [Get](ByVal appliesTo As String) As List(Of CssStyle)
        Return WebCssStyleController.GetCssStyles(
            BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid), appliesTo)
    End Function
End Class
