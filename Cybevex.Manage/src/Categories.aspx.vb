Imports Cybevex.Model
Imports Talrarix.MvcControllers
Imports Cybevex.Controller

Public Class Categories
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The permission check runs before the context is set or any data is bound.
        CType(Master, ManageMaster).ConfirmAccess(Permissions.Design)
        CType(Master, ManageMaster).SetPageContext(PageContexts.Categories, "")

        ' The header text is set on every request, postbacks included, not only on the first load.
        grdCategories.Columns(0).HeaderText = Resources.Strings.Name

        ' Categories are fetched and bound only on the first load, not again on postbacks.
        If Not Page.IsPostBack Then
            BindCategories()
        End If
    End Sub

    Private Sub BindCategories()
        grdCategories.DataSource = CategoryController.GetCategories(UserSettings.BusinessUnit)
        grdCategories.DataBind()
    End Sub

    ''' <summary>
    ''' The edit page opened with no ID treats the category as new.
    ''' </summary>
    Protected Sub btnNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNew.Click
        Response.Redirect("CategoryEdit.aspx")
    End Sub
End Class
