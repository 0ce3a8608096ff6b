' Builds the MVC route table, which is matched top to bottom so the first matching route handles a
' request: fixed legacy and handler URLs come first, then the wizard and form patterns, and the
' generic controller/action/id route last.
Imports System.Web.Mvc
Imports System.Web.Routing

Public Class RouteConfig
    Public Shared Sub RegisterRoutes(ByVal routes As RouteCollection)
        routes.IgnoreRoute("{resource}.axd/{*pathInfo}")

        ' Add legacy routes
        routes.MapRoute("Legacy Default", "Default.aspx", New With {.controller = "Home", .action = "Index"})
        routes.MapRoute("Legacy Launch", "Launch.aspx", New With {.controller = "Launch", .action = "Index"})
        routes.MapRoute("Legacy TemplateWizard", "TemplateWizard.aspx", New With {.controller = "WizardSupport", .action = "LegacyTemplateWizard"})
        routes.MapRoute("Legacy Portal", "Portal.aspx", New With {.controller = "Portal", .action = "Index"})
        ' The namespace argument limits controller lookup for this route and the next to
        ' Talrarix.MvcControllers.
        routes.MapRoute("Legacy Login", "WebLogin.aspx", New With {.controller = "Account", .action = "Login"}, New String() {"Talrarix.MvcControllers"})
        routes.MapRoute("Legacy SAML", "SamlAuthenticate.aspx", New With {.controller = "Account", .action = "SamlAuthenticate"}, New String() {"Talrarix.MvcControllers"})
        routes.MapRoute("Legacy Default Portal", "DefaultPortal.aspx", New With {.controller = "Home", .action = "Portal"})
        ' This comes after the legacy mappings so those pages still route, while any other .aspx
        ' URL is skipped by MVC routing.
        routes.IgnoreRoute("{resource}.aspx/{*pathInfo}")

        ' The id constraint accepts only a hyphenated GUID, e.g.
        ' wizard/3f2a9c10-1b2c-4d5e-8f90-a1b2c3d4e5f6, so other ids fall through to later routes.
        routes.MapRoute(
            "Wizard",
            "wizard/{id}",
            New With {.controller = "Wizard", .action = "Index", .id = UrlParameter.Optional},
            New With { .id = "^[0-9a-fA-F]{8}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9a-fA-F]{4}\-[0-9‌​a-fA-F]{12}$" }
        )

        routes.MapRoute("Form start action", "form/{folder}/{form}", New With {.controller = "Form", .action = "Index"})

        routes.MapRoute("Doc download", "DocumentDownload.ashx/{filename}", New With {.controller = "WizardSupport", .action = "DocumentDownload"})
        routes.MapRoute("Img download", "GetImage.ashx", New With {.controller = "WizardSupport", .action = "GetImage"})

        ' Controller lookup for the catch-all route is limited to the two listed namespaces.
        routes.MapRoute(
            "Default",
            "{controller}/{action}/{id}",
            New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional},
            New String() {"Cybevex.Produce", "Talrarix.MvcControllers"}
        )
    End Sub
End Class
