' Ends requests whose session has been logged out. For an authenticated request that carries the
' session cookie, it reads the token, asks the session controller whether that session is logged
' out, and if so answers 401 without calling the rest of the pipeline.
Imports System.Web
Imports Microsoft.Owin
Imports Cybevex.Controller
Imports Cybevex.Auth

Public Class TalrarixPostAuthMiddleware
    Inherits OwinMiddleware

    Public Sub New([next] As OwinMiddleware)
        MyBase.New([next])
    End Sub

    Public Overrides Async Function Invoke(context As IOwinContext) As Task
        Dim currentContext As HttpContextWrapper = context.Environment("System.Web.HttpContextBase")
        If currentContext.Request.IsAuthenticated Then
            Dim validationCookie = currentContext.Request.Cookies(SessionProperties.CookieName())
            If validationCookie IsNot Nothing Then
                Dim cookieValue As String = validationCookie.Value

                ' Check session token is stored in cookie in chunks
                If cookieValue.StartsWith("chunks:", StringComparison.Ordinal) Then
                    ' Takes the first chunk cookie; if that cookie is absent, Nothing is passed to
                    ' the logout check.
                    cookieValue = currentContext.Request.Cookies(SessionProperties.CookieNameChunk1())?.Value
                End If

                If UserSessionController.SessionLoggedOut(cookieValue) Then
                    currentContext.Response.StatusCode = 401
                    Exit Function
                End If
            End If
        End If

        Await [Next].Invoke(context)
    End Function
End Class
