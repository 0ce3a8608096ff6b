' Action filter that sends guest users to the application's home page result instead of running
' the decorated action.
Imports System.Web.Mvc
Imports Talrarix.MvcControllers

Public Class RestrictGuestAttribute
    Inherits ActionFilterAttribute

    Public Overrides Sub OnActionExecuting(filterContext As ActionExecutingContext)
        If UserSettings.IsGuest Then
            filterContext.Result = ApplicationSettings.HomePageActionResult()
        End If
    End Sub
End Class
