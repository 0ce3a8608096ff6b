' Returns the address fields of the calling user's business unit, which is looked up from the user
' id on each request.
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class AddressFieldsController
    Inherits ApiController

    Public Function [Get]() As List(Of Variable)
        Return AddressController.GetAddressFields(BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid))
    End Function
End Class
