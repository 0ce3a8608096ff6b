Imports System.Web.Mvc
Imports System.Web.Routing

Public Class RouteConfig
    Public Shared Sub RegisterRoutes(ByVal routes As RouteCollection)
        routes.IgnoreRoute("{resource}.axd/{*pathInfo}")

        ' MapRoute takes the following parameters, in the specified order:
        ' (Name, URL, Defaults)
        routes.MapRoute("Legacy Login", "WebLogin.aspx", New With {.controller = "Account", .action = "Login"}, {"Talrarix.MvcControllers"})
        routes.MapRoute("Legacy SAML", "SamlAuthenticate.aspx", New With {.controller = "Account", .action = "SamlAuthenticate"}, {"Talrarix.MvcControllers"})
        ' From here on, .aspx requests are left to Web Forms. The two legacy pages are mapped
        ' above this rule so they still reach the Account controller.
        routes.IgnoreRoute("{resource}.aspx/{*pathInfo}")
        routes.MapRoute(
            "Default", ' Route name
            "{controller}/{action}/{id}", ' URL with parameters
            New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional}, ' Parameter defaults
            {"Cybevex.Manage", "Talrarix.MvcControllers"}
        )

    End Sub
End Class
