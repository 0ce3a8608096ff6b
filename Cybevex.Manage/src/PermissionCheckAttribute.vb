' MVC filter that redirects to the licence page when the business unit's licence is invalid, and
' to the access-denied page when the Area permission is missing.
Imports System.Web.Mvc
Imports Cybevex.Controller
Imports Cybevex.Model

Public Class PermissionCheckAttribute
    Inherits System.Web.Mvc.ActionFilterAttribute

    Public Property Area As Permissions

    Public Overrides Sub OnActionExecuting(filterContext As ActionExecutingContext)
        If Not LicenseController.GetLicense(Talrarix.MvcControllers.UserSettings.BusinessUnit).IsValid Then
            filterContext.Result = New RedirectResult("~/LicenseManager.aspx")
        End If

        ' Runs even after a licence redirect, so when both checks fail the access-denied redirect
        ' is used.
        If Not Talrarix.MvcControllers.UserSettings.HasAccess(Area) Then
            filterContext.Result = New RedirectResult("~/AccessDenied.aspx")
        End If
    End Sub
End Class
