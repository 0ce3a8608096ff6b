Public Class ApplicationSettings

    Private Sub New()
    End Sub

    Public Shared Function TranslateResource(ByVal term As String) As String
        Dim safeTerm As String = term
        safeTerm = Replace(safeTerm, " ", "")
        safeTerm = Replace(safeTerm, "(", "_")
        safeTerm = Replace(safeTerm, ")", "_")
        safeTerm = Replace(safeTerm, "|", "_")
        safeTerm = Replace(safeTerm, "-", "_")
        safeTerm = Replace(safeTerm, "/", "_")
        safeTerm = Replace(safeTerm, "\", "_")
        safeTerm = Replace(safeTerm, ":", "_")
        Dim resource As String = Resources.Strings.ResourceManager.GetString(safeTerm)

        If Not String.IsNullOrEmpty(resource) Then
            Return resource
        Else
            Return term
        End If
    End Function

End Class
