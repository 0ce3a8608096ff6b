Imports Cybevex.Library
Imports Talrarix.MvcControllers

Public Class ResourceTextTests

    ' The version grid of ContentVersions.aspx shows an approved version with an expiry date as
    ' the YesExpiresOn resource filled with that date.
    <Fact>
    Public Sub ApprovedVersionShowsItsExpiryDate()
        Dim expiry As New DateTime(2031, 5, 1, 12, 0, 0, DateTimeKind.Utc)
        Dim version As New ContentVersion With {.Approved = ApprovedState.Yes, .ExpiryDate = expiry}

        Dim text As String = New Cybevex.Manage.ContentVersions().GetApprovedText(version)

        Assert.Equal("Yes (expires on " & UserSettings.FormatLocalDate(expiry, "d", False) & ")", text)
    End Sub

End Class
