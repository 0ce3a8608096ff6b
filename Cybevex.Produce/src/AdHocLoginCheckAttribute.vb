' Action filter that sends temporary or guest users to the temporary login page when the
' AnswerFileId in the query string differs from the one held in their settings.
Imports System.Web.Mvc
Imports Talrarix.MvcControllers

Public Class AdHocLoginCheckAttribute
    Inherits ActionFilterAttribute

    Public Overrides Sub OnActionExecuting(ByVal filterContext As System.Web.Mvc.ActionExecutingContext)
        If (UserSettings.IsTemporaryUser Or UserSettings.IsGuest) _
            AndAlso filterContext.HttpContext.Request.QueryString("AnswerFileId") <> "" Then
            Dim answerFileId As Integer = Integer.Parse(filterContext.HttpContext.Request.QueryString("AnswerFileId"))
            ' A null CurrentAnswerFileId makes the comparison Nothing, so GetValueOrDefault gives
            ' False and the user is redirected as well.
            If Not (UserSettings.CurrentAnswerFileId = answerFileId).GetValueOrDefault() Then
                Dim loginUrl = ApplicationSettings.ProduceUrl() + "Account/TempLogin?lo=1"
                filterContext.Result = ApplicationSettings.RedirectScript(loginUrl, String.Empty)
            End If
        End If
    End Sub
End Class
