''' <summary>
''' Lists the roles of the signed-in user's business unit after the master page confirms Security
''' permission, and sends the New button to the edit page without an ID.
''' </summary>
Public Class Security
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Cybevex.Model.Permissions.Security)
        CType(Master, ManageMaster).SetPageContext(PageContexts.SecurityPage, "")

        ' The header is set on every request, postbacks included, not only when the grid is first
        ' bound.
        grdRoles.Columns(0).HeaderText = Resources.Strings.Name
        If Not Page.IsPostBack Then BindRoles()
    End Sub

    Private Sub BindRoles()
        grdRoles.DataSource = Cybevex.Controller.RoleController.GetRoles(Talrarix.MvcControllers.UserSettings.BusinessUnit)
        grdRoles.DataBind()
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Response.Redirect("SecurityEdit.aspx")
    End Sub

End Class
