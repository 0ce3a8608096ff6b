Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports System.Web

Public Class DataObjectList
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' New Guid throws when the DataSourceId parameter is missing or not a valid GUID, so the
        ' request fails before any data source lookup.
        Dim dataSourceId As New Guid(context.Request("DataSourceId"))
        Dim objectType = New Guid(context.Request("ObjectType"))
        Dim dataSource As DataService = DataServiceController.GetDataService(dataSourceId, UserSettings.TenantKey)
        Dim authentication = DataHelper.CreateAuthObject(dataSource)
        ' RunSync blocks this request thread until the provider's asynchronous object list
        ' finishes; the raw "term" query value is passed through unchanged and is Nothing when
        ' absent.
        Dim result = AsyncHelper.RunSync(Function() ExtensionService.ExtensionService.GetDatasource(dataSource.ProviderName, UserSettings.BusinessUnit).ObjectListAsync(
            dataSource.ConnectionString,
            context.Request.QueryString("term"),
            objectType,
            authentication,
            New DatasourceProperties(UserSettings.BusinessUnit, UserSettings.UserGuid, Guid.Empty, DataServiceController.GetDataServiceSchema(dataSource, True))))

        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        ' Whatever ObjectListAsync returned is written to the response as JSON.
        Dim serializedResult = serializer.Serialize(result)
        context.Response.ContentType = "application/json"
        context.Response.Write(serializedResult)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new handler instance for each request.
            Return False
        End Get
    End Property

End Class
