Imports System.Web
Imports Microsoft.Owin

''' <summary>
''' Marks every response as not cacheable before the rest of the pipeline runs.
''' </summary>
Public Class TalrarixPreAuthMiddleware
    Inherits OwinMiddleware

    Public Sub New([next] As OwinMiddleware)
        MyBase.New([next])
    End Sub

    Public Overrides Async Function Invoke(context As IOwinContext) As Task
        Dim currentContext As HttpContextWrapper = context.Environment("System.Web.HttpContextBase")

        currentContext.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        currentContext.Response.Cache.AppendCacheExtension("no-store")
        currentContext.Response.Headers.Set("Pragma", "no-cache")
        ' An invalid Expires value is treated as already expired.
        currentContext.Response.Headers.Set("Expires", "-1")
        Await [Next].Invoke(context)
    End Function
End Class
