Imports System.Web.Mvc

''' <summary>
''' Mvc Action Filter that verifies a POST
''' </summary>
Public Class HttpPostOrRedirectAttribute
    Inherits ActionFilterAttribute

    ''' <summary>
    ''' Ensure request is a POST request, else display error and redirect to homepage
    ''' </summary>
    Public Overrides Sub OnActionExecuting(ByVal filterContext As System.Web.Mvc.ActionExecutingContext)
        If (filterContext.HttpContext.Request.HttpMethod = "POST") Then
            MyBase.OnActionExecuting(filterContext)
        Else
            ' A non-POST here is treated as an expired form. The message goes in Session for the
            ' default page, so session state must be enabled.
            filterContext.HttpContext.Session("RedirectError") = Resources.Strings.SessionExpiredMessage
            ' Setting Result means the action never runs.
            filterContext.Result = New RedirectResult(Talrarix.MvcControllers.ApplicationSettings.DefaultPageURL())
        End If
    End Sub
End Class
