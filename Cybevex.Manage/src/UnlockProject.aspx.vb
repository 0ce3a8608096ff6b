' Asks for a comment and unlocks a project, labelled as either an unlock or a save by the Type
' query value. Both modes need design permission and edit rights on the project's folder. The
' click handler unlocks the project given by ID with the comment and returns to its editor.
Imports System.Web
Imports System.Web.UI.WebControls
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Talrarix.MvcControllers

Partial Public Class UnlockProject
    Inherits BasePage


#Region "Page Methods"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Both branches require the same permission; Type changes only the page context and,
        ' below, the button and prompt text.
        If Request.QueryString("Type") = "Unlock" Then
            CType(Master, ManageMaster).ConfirmAccess(Permissions.Design)
            CType(Master, ManageMaster).SetPageContext(PageContexts.UnlockProject, "")
        Else
            CType(Master, ManageMaster).ConfirmAccess(Permissions.Design)
            CType(Master, ManageMaster).SetPageContext(PageContexts.SaveProject, "")
        End If

        ' Runs on every request, including the postback that unlocks.
        If Request.QueryString("ID") <> "" Then
            Dim editProject As Project = ProjectController.GetProject(New Guid(Request.QueryString("ID")))

            If Not ContentFolderController.UserCanEdit(editProject.FolderGuid, UserSettings.UserGuid) Then
                CType(Master, ManageMaster).AccessDenied()
            End If
        End If

        If Not Page.IsPostBack Then

            btnUnlock.Text = If(Request.QueryString("Type") = "Unlock", Resources.Strings.Unlock, Resources.Strings.Save)
            litComment.Text = If(Request.QueryString("Type") = "Unlock", Resources.Strings.ProjectUnlockMsg, Resources.Strings.ProjectImportMsg)

        End If
    End Sub

    Protected Sub btnUnlock_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUnlock.Click
        If (Page.IsValid) Then
            ' Unlocks only when the validators pass, parsing the ID again from the query string.
            ProjectController.UnlockProject(New Guid(Request.QueryString("ID")), txtComment.Text, UserSettings.UserGuid, True)

            Response.Redirect("ProjectEdit.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
        End If
    End Sub

    Private Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("ProjectEdit.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

#End Region

End Class
