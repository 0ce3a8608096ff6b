Imports System.Web.Http
Imports Cybevex.ApiControllers.Common

Public Class WebApiConfig
    Public Shared Sub Register(ByVal config As HttpConfiguration)
        ' Web API configuration and services
        ' [Serializable] classes are written and read by their public properties, as Json.NET does outside Web API.
        DirectCast(config.Formatters.JsonFormatter.SerializerSettings.ContractResolver, Newtonsoft.Json.Serialization.DefaultContractResolver).IgnoreSerializableAttribute = True

        ' Web API routes
        config.MapHttpAttributeRoutes()

        ' A letters-only second segment is read as an action, e.g. api/v1/x/abc. A numeric one,
        ' e.g. api/v1/x/12, falls to the routes below.
        config.Routes.MapHttpRoute(
            name:="ApiAction",
            routeTemplate:="api/v1/{controller}/{action}/{id}",
            defaults:=New With {.id = RouteParameter.Optional},
            constraints:=New With {
                .action = "^[a-z]+$"
            }
        )
        ' GET requests go to the Get action. Other methods fall through to DefaultApi, where the
        ' HTTP verb picks the action.
        config.Routes.MapHttpRoute(
            name:="DefaultApiGet",
            routeTemplate:="api/v1/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional, .action = "Get"},
            constraints:=New With {.httpMethod = New System.Web.Http.Routing.HttpMethodConstraint(Net.Http.HttpMethod.Get)}
        )
        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="api/v1/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )

        'Allow OPTIONS browser pre-check
        config.MessageHandlers.Add(New AllowOptionsHandler())
    End Sub
End Class
