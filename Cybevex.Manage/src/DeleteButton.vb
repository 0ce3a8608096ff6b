Imports System.Web.UI.WebControls

Public Class DeleteButton
    Inherits Button

    Private Sub DeleteButton_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' The script is registered under one type and key, so a page with several delete buttons
        ' emits it only once.
        Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "DeletePrompt", _
            String.Format("<script src=""{0}?v=3"" type=""text/javascript""></script>", ResolveUrl("~/Scripts/DeletePrompt.js")))

        If Me.Text = "" Then
            Me.Text = Resources.Strings.Delete
        End If

        ' The handler returns the confirm result, so the postback is cancelled when the user
        ' declines.
        Attributes("onClick") = String.Format("return confirmDelete('{0}');", Resources.Strings.ConfirmDelete)
    End Sub
End Class
