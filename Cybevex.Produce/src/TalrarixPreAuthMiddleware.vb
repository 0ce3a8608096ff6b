' OWIN middleware that runs before authentication: it marks every response as not cacheable and
' ends some requests early. After the rest of the pipeline has run, it turns redirects on AJAX
' calls into 401 responses.
Imports System.Runtime.Caching
Imports System.Web
Imports Microsoft.Owin

Public Class TalrarixPreAuthMiddleware
    Inherits OwinMiddleware

    Public Sub New(ByVal [next] As OwinMiddleware)
        MyBase.New([next])
    End Sub

    Public Overrides Async Function Invoke(context As IOwinContext) As Threading.Tasks.Task
        Dim httpContext As HttpContextWrapper = DirectCast(context.Environment("System.Web.HttpContextBase"), HttpContextWrapper)
        httpContext.Response.Headers.Set("Cache-Control", "no-store; no-cache")
        httpContext.Response.Headers.Set("Pragma", "no-cache")
        httpContext.Response.Headers.Set("Expires", "-1")

        'return 304 for multiple questions form start actions
        If (httpContext.Request.HttpMethod = "POST") AndAlso (httpContext.Request.ContentLength = 0) _
            AndAlso (httpContext.Request.RawUrl.IndexOf("/wizard/", StringComparison.OrdinalIgnoreCase) > -1) Then
            httpContext.Response.StatusCode = Net.HttpStatusCode.NotModified
            httpContext.Response.StatusDescription = "Zero content length POST"
            ' Returning without calling Next skips authentication and every later middleware.
            Return
        End If

        If (httpContext.Request.QueryString("Logout") = "1") Then
            ' Logout=1 is replaced by l=0 case-insensitively, so the return URL does not start
            ' another logout when LogOff sends the user back.
            Dim url As String = System.Web.HttpUtility.UrlEncode(Replace(httpContext.Request.RawUrl, "Logout=1", "l=0", , , CompareMethod.Text))
            httpContext.Response.Redirect("~/Account/LogOff?returnurl=" & url)
            Return
        End If

        If (String.Equals(httpContext.Request.QueryString("flag"), "bypassskincache", StringComparison.OrdinalIgnoreCase)) Then
            ' The cache key is the last path segment plus ProjectSkin, e.g.
            ' /form/a/b?flag=bypassskincache removes bProjectSkin.
            MemoryCache.Default.Remove(httpContext.Request.Path.Substring(httpContext.Request.Path.LastIndexOf("/") + 1).ToString() + "ProjectSkin")
        End If

        Await Me.Next.Invoke(context)

        ' Windows users are left alone; for others, an AJAX response that ended as a 302 is
        ' cleared and sent as 401, so the script sees the failure instead of following the
        ' redirect.
        If Not TypeOf httpContext.User Is System.Security.Principal.WindowsPrincipal AndAlso httpContext.Response.StatusCode = 302 AndAlso
                System.Web.Mvc.AjaxRequestExtensions.IsAjaxRequest(httpContext.Request) Then
            httpContext.Response.Clear()
            httpContext.Response.StatusCode = 401
        End If
    End Function
End Class
