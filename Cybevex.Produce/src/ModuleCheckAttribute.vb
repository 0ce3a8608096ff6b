' Action filter that redirects to log off with dup=1 when the current user's business unit is not
' licensed for the module set in ModuleId.
Imports System.Web.Mvc
Imports Cybevex.Model

Public Class ModuleCheckAttribute
    Inherits ActionFilterAttribute

    Public Property ModuleId As CybevexModule

    Public Overrides Sub OnActionExecuting(filterContext As ActionExecutingContext)
        If Not Controller.LicenseController.HasModule(Talrarix.MvcControllers.UserSettings.BusinessUnit, Me.ModuleId) Then
            filterContext.Result = New RedirectResult("~/Account/LogOff?dup=1")
        End If
    End Sub
End Class
