' Action selector that lets an action serve a request only when the request holds a non-empty
' value under the SubmitButton name. This lets one form's buttons reach different actions.
Imports System.Reflection
Imports System.Web.Mvc

Public Class OnlyIfPostedFromButtonAttribute
    Inherits ActionMethodSelectorAttribute
    Public Property SubmitButton As String

    Public Overrides Function IsValidForRequest(ByVal controllerContext As ControllerContext, ByVal methodInfo As MethodInfo) As Boolean
        Return Not String.IsNullOrEmpty(controllerContext.HttpContext.Request(SubmitButton))
    End Function
End Class
