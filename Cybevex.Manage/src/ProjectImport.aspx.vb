' This is the first step of a project import: the page takes an uploaded project file, stores its
' bytes in session and redirects to ProjectImportDetail.aspx. With an ID in the query string, the
' import targets an existing project whose folder the user must be able to edit. Without one, the
' FolderGuid is passed on instead.
Imports Cybevex.Model
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Public Class ProjectImport : Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        DirectCast(Master, ManageMaster).ConfirmAccess(Cybevex.Model.Permissions.Design)
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.ProjectImport, "")

        valFileUpload.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.ProjectFile)

        If Not Page.IsPostBack Then
            ' The folder edit check runs only on first load and only when an ID is present. A new
            ' import relies on the Design check above.
            If Request.QueryString("Id") <> "" Then
                If Not ContentFolderController.UserCanEdit(ProjectController.GetProject(New Guid(Request.QueryString("ID"))).FolderGuid, UserSettings.UserGuid) Then
                    DirectCast(Master, ManageMaster).AccessDenied()
                End If
            End If
        End If
    End Sub


    Protected Sub btnUpload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpload.Click

        If fileUpload.HasFile Then
            ' The whole file is held in session under Upload, where the detail page must read it.
            ' Each new upload replaces it.
            Session("Upload") = fileUpload.FileBytes
            If Request.QueryString("Id") <> "" Then
                Response.Redirect("ProjectImportDetail.aspx?ID=" & System.Web.HttpUtility.UrlEncode(Request.QueryString("Id")))
            Else
                Response.Redirect("ProjectImportDetail.aspx?FolderGuid=" & System.Web.HttpUtility.UrlEncode(Request.QueryString("FolderGuid")))
            End If
        Else
            ' HasFile is false both when no file was chosen and when the file is empty, so both
            ' cases show this warning.
            DisplayMessage(Resources.Strings.MsgProjectInvalidFile, True)
        End If

    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        ' With no ID this was a new import, so Back returns to the project list rather than an
        ' edit page.
        If Request.QueryString("ID") = "" Then
            Response.Redirect("Projects.aspx")
        Else
            Response.Redirect("ProjectEdit.aspx?ID=" & System.Web.HttpUtility.UrlEncode(Request.QueryString("ID")))
        End If
    End Sub

    Private Sub DisplayMessage(message As String, warning As Boolean)
        msg.Visible = True

        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If

        msg.InnerText = message
    End Sub
End Class
