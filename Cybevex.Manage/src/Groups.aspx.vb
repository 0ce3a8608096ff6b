' Lists the groups of the user's business unit in a grid for console users and links to the edit
' page for new groups. As each row is created, a system group's name is replaced with a localised,
' HTML-encoded name. GetGroupType supplies the type column's text from the external flag.
Imports System.Web.UI.WebControls
Imports Talrarix.MvcControllers

Public Class Groups
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Model.Permissions.Console)
        CType(Master, ManageMaster).SetPageContext(PageContexts.Groups, "")

        ' Headers are set on every load, not just the first, so they always come from the current
        ' resource strings.
        grdGroups.Columns(0).HeaderText = Resources.Strings.Name
        grdGroups.Columns(1).HeaderText = Resources.Strings.Type

        If Not Page.IsPostBack Then
            BindUserGroups()
        End If
    End Sub

    Private Sub BindUserGroups()
        grdGroups.DataSource = Controller.GroupController.GetGroups(UserSettings.BusinessUnit)
        grdGroups.DataBind()
    End Sub

    Protected Sub btnNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNew.Click
        Response.Redirect("GroupEdit.aspx")
    End Sub

    Protected Sub grdGroups_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdGroups.RowCreated
        Dim group As Model.Group

        ' DataItem is only set during DataBind; on postbacks, rows rebuilt from view state have no
        ' DataItem, so this check skips them.
        If e.Row.RowType = DataControlRowType.DataRow AndAlso e.Row.DataItem IsNot Nothing Then
            group = DirectCast(e.Row.DataItem, Model.Group)
            If group.IsSystemGroup Then
                e.Row.Cells(0).Text = Microsoft.Security.Application.Encoder.HtmlEncode(General.LocaliseGroupName(group.Name))
            End If
        End If

    End Sub

    Public Function GetGroupType(isExternalGroup as boolean) As String
        If isExternalGroup Then
            Return Resources.Strings.ExternalGroup
        Else
            Return Resources.Strings.CybevexGroup
        End If
    End Function
End Class
