Imports System.Web
Imports Talrarix.Model.Apis
Imports Cybevex.Common.Web

''' <summary>
''' Every action resolves the caller's business unit from the current user, so a user only sees the
''' data services of that unit.
''' </summary>
<DesignPermissions>
Public Class DataServicesController
    Inherits System.Web.Http.ApiController

    Public Function [Get]() As List(Of DataService)
        Dim businessUnit = Cybevex.Controller.BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))
        ' Maps each data service to a DataService with just its guid, name and provider name;
        ' anything else on the source object is left out.
        Return Cybevex.Controller.DataServiceController.GetDataServices(businessUnit) _
            .Select(Function(ds) New DataService() With {.DataServiceGuid = ds.DataServiceGuid, .Name = ds.Name, .ProviderName = ds.ProviderName }).ToList()
    End Function
End Class
