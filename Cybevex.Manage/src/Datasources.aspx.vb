' Lists the data services of the current user's business unit in a grid for users holding the
' datasources permission, and sends them to the edit page to add a new one. Each load checks
' access and sets the grid's header text from resources, while the grid's data is bound only on
' the first request.
Imports System.Web
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Talrarix.MvcControllers

Public Class Datasources
    Inherits BasePage

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        DirectCast(Master, ManageMaster).ConfirmAccess(Model.Permissions.Datasources)
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.Datasources, "")

        grdDatasources.Columns(0).HeaderText = Resources.Strings.Name
        grdDatasources.Columns(1).HeaderText = Resources.Strings.ConnectionType

        ' Binding only on the first load keeps postbacks from refetching and rebinding the grid.
        If Not Page.IsPostBack Then
            BindDatasources()
        End If
    End Sub

    Private Sub BindDatasources()
        Dim dsc As DataServiceCollection = DataServiceController.GetDataServices(UserSettings.BusinessUnit)
        grdDatasources.DataSource = dsc
        grdDatasources.DataBind()
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Response.Redirect("DatasourceEdit.aspx")
    End Sub
End Class
