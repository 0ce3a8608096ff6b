Imports System.Net.Http
Imports System.Web.Http
Imports Microsoft.AspNet.WebApi.MessageHandlers.Compression
Imports Microsoft.AspNet.WebApi.MessageHandlers.Compression.Compressors
Imports Microsoft.AspNet.WebApi.MessageHandlers.Compression.Interfaces

Public Class WebApiConfig
    ''' <summary>
    ''' Inserting at index 0 makes compression the outermost handler, so it compresses the final
    ''' response of every later handler.
    ''' </summary>
    Public Shared Sub Register(ByVal config As HttpConfiguration)
        ' Note the order the compressors are passed into the 
        ' ServerCompressionHandler is their priority order.
        GlobalConfiguration.Configuration.MessageHandlers.Insert(0,
            New ServerCompressionHandler(New ICompressor() {New GZipCompressor(), New DeflateCompressor()}))
        ' [Serializable] classes are written and read by their public properties, as Json.NET does outside Web API.
        DirectCast(config.Formatters.JsonFormatter.SerializerSettings.ContractResolver, Newtonsoft.Json.Serialization.DefaultContractResolver).IgnoreSerializableAttribute = True
        config.MapHttpAttributeRoutes()

        ' Specific routes must precede DefaultApi. The catch-all takes the remaining path:
        ' documentwebdav/5/a/b.docx gives id 5, filename "a/b.docx".
        config.Routes.MapHttpRoute(
            name:="WebDavAction",
            routeTemplate:="api/v1/documentwebdav/{id}/{*filename}",
            defaults:=New With {.controller = "DocumentWebDAV"}
        )

        config.Routes.MapHttpRoute(
            name:="ApiAction",
            routeTemplate:="api/v1/login/{action}",
            defaults:=New With {.controller = "Login"}
        )

        ' The admin workflow API answers reassign and revert with a link named GetAdminWorkflowById;
        ' no action carries that name, so the route is registered here.
        config.Routes.MapHttpRoute(
            name:="GetAdminWorkflowById",
            routeTemplate:="api/v1/admin/workflow/{id}"
        )

        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="api/v1/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )

        ' Allow OPTIONS requests not to count as cross domain requests
        config.MessageHandlers.Add(New Cybevex.ApiControllers.Common.AllowOptionsHandler())
    End Sub
End Class
