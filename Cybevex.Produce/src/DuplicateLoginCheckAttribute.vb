' Action filter that, before the decorated action runs, replaces its result with a log-off
' redirect carrying dup=1 whenever LogonTracking reports a duplicate login.
Imports System.Web.Mvc

Public Class DuplicateLoginCheckAttribute
    Inherits ActionFilterAttribute

    Public Overrides Sub OnActionExecuting(filterContext As ActionExecutingContext)
        If LogonTracking.IsDuplicate Then
            filterContext.Result = New RedirectResult("~/Account/LogOff?dup=1")
        End If
    End Sub
End Class
