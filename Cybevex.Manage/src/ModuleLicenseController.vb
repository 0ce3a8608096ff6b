Imports System.Web
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class ModuleLicenseController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Returns True when the caller's business unit is licensed for the requested module, otherwise
    ''' False.
    ''' </summary>
    Public Function [Get](moduleType As CybevexModule) As Boolean
        Return LicenseController.HasModule(BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User)), moduleType)
    End Function
End Class
