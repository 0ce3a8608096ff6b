' Lists the licensed modules of the caller's business unit as enum integer values turned into
' strings; for example, a module with value 3 gives "3".
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Controller

<DesignPermissions>
Public Class ModuleLicensesController
    Inherits ApiController

    Public Function [Get]() As List(Of String)
        Dim businessUnit = BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid)
        Dim moduleIds As New List(Of String)
        For Each [module] As Model.CybevexModule In LicenseController.GetLicense(businessUnit).Modules
            moduleIds.Add(CInt([module]).ToString())
        Next

        Return moduleIds
    End Function
End Class
