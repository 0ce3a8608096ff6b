' Passes HTML straight to the common sanitizer as a static call.
Imports Cybevex.Common

Public Class HtmlParsing
  Public Shared Function Sanitize(html As String) As String
    Return Common.HtmlParsing.Sanitize(html)
  End Function

End Class
