''' <summary>
''' Ties each derived page's view state to the current session's ID.
''' </summary>
Public Class BasePage
    Inherits System.Web.UI.Page

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.ViewStateUserKey = Session.SessionID
    End Sub

End Class
