Imports System.Net.Http
Imports System.Web
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.ExtensionService
Imports Cybevex.Model

<DesignPermissions>
Public Class SupportedHierarchicalFilterComparisonsController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Asks the data source extension which comparisons it supports in hierarchical filters on the
    ''' object's type.
    ''' </summary>
    Public Function [Get](dataServiceGuid As Guid, dataObjectGuid As Guid) As List(Of ComparisonType)
        'Get extension and ask which types it can use, return as a list
        Dim businessUnitGuid = BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))
        Dim providerName = DataServiceController.GetDataServiceProviderName(dataServiceGuid)
        Dim dataObj As DataObject = DataObjectController.GetDataObject(dataObjectGuid)

        ' Returns Nothing when the provider name is empty, the data object is missing, or the
        ' object's data service differs from the one requested.
        If String.IsNullOrEmpty(providerName) OrElse dataObj Is Nothing OrElse dataObj.DataServiceGuid <> dataServiceGuid Then
            Return Nothing
        End If

        ' The extension is chosen by provider name and business unit, then asked only about this
        ' object's type.
        Dim extension = ExtensionService.ExtensionService.GetDatasource(providerName, businessUnitGuid)
        Return extension.SupportedHierarchicalFilterComparisons(dataObj.ObjectType)
    End Function

End Class
