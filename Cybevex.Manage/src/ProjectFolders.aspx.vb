' Lists the publish folders of the project given by the id query string, for users with Design
' permission, with a way back to that project's edit page.
Imports System.Web.UI

Public Class ProjectFolders : Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        DirectCast(Master, ManageMaster).ConfirmAccess(Cybevex.Model.Permissions.Design)
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.ProjectPublishFolders, "")

        If Not Page.IsPostBack Then
            BindFolders()
        End If
    End Sub

    Private Sub BindFolders()
        ' A missing or empty id leaves the grid unbound, so it shows no rows.
        If Request.QueryString("id") <> "" Then
            odsFolders.SelectParameters("ProjectGuid").DefaultValue = Request.QueryString("id")
            grdFolders.DataBind()
        End If
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        ' The id is URL-encoded so that any value round-trips safely.
        Response.Redirect("ProjectEdit.aspx?id=" & System.Web.HttpUtility.UrlEncode(Request.QueryString("id")))
    End Sub
End Class
