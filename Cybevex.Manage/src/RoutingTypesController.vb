Imports System.Web
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class RoutingTypesController
    Inherits System.Web.Http.ApiController

    Public Function [Get](providerType As Integer, checkLicence As Boolean) As RoutingTypeCollection
        Dim businessUnit = BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))
        ' Gets all routing types for the provider type; the licence filter below only runs when
        ' checkLicence is True.
        Dim types = RoutingTypeController.GetRoutingTypes(providerType)
        Dim module_type As CybevexModule

        If checkLicence Then
            ' The list is walked backwards so RemoveAt does not shift items that are still to be
            ' checked.
            For i = types.Count - 1 To 0 Step -1
                Dim moduleId As String = types(i).ModuleId
                ' A type is removed only if its ModuleId parses to a module the unit lacks; an
                ' empty or unparseable ModuleId keeps the type.
                If Not String.IsNullOrEmpty(moduleId) AndAlso
                        [Enum].TryParse(moduleId, module_type) AndAlso
                        Not LicenseController.HasModule(businessUnit, module_type) Then
                    types.RemoveAt(i)
                End If
            Next
        End If

        Return types

    End Function
End Class
