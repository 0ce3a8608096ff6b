' Lists the projects related to the content item named by the "id" query string, in a paged grid
' fed by an object data source. Page_Load checks Design permission and sets the localized column
' headers on every request, but binds only on the first. BindProjects passes the content id and
' the user's business unit to the data source. Each bound row then gets its modified date in the
' user's local time and its type as a localized name. The back button returns to the content item
' editor for the same id.
Imports System.Web
Imports Cybevex.Controller
Imports Talrarix.MvcControllers

Public Class RelatedProjects
    Inherits BasePage

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents up As Global.System.Web.UI.UpdatePanel
    Protected WithEvents grdProjects As Global.Cybevex.Manage.PagedGridView
    Protected WithEvents odsProjects As Global.System.Web.UI.WebControls.ObjectDataSource

    ''' <summary>
    ''' Grid column indexes, with column 0 holding the project name; Page_Load and RowDataBound both
    ''' rely on them, so they must follow the grid's column order.
    ''' </summary>
    Private Const m_ColProjectType As Integer = 1
    Private Const m_ColModifiedDate As Integer = 2
    Private Const m_ColModifiedBy As Integer = 3

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Model.Permissions.Design)
        CType(Master, ManageMaster).SetPageContext(PageContexts.RelatedProjects, "")

        ' Headers are reset on postbacks too.
        grdProjects.Columns(0).HeaderText = Resources.Strings.ProjectName
        grdProjects.Columns(m_ColProjectType).HeaderText = Resources.Strings.Type
        grdProjects.Columns(m_ColModifiedDate).HeaderText = Resources.Strings.Modified
        grdProjects.Columns(m_ColModifiedBy).HeaderText = Resources.Strings.ModifiedBy

        If Not Page.IsPostBack Then
            BindProjects()
        End If

    End Sub

    Private Sub BindProjects()

        ' A missing id reads as Nothing, which VB compares equal to "", so the grid is left
        ' unbound and empty.
        If Request.QueryString.Item("id") <> "" Then
            ' Defaults are set before DataBind so the select call receives them.
            odsProjects.SelectParameters.Item("ContentGuid").DefaultValue = Request.QueryString.Item("id")
            odsProjects.SelectParameters.Item("BusinessUnitGuid").DefaultValue = UserSettings.BusinessUnit.ToString
            grdProjects.DataBind()
        End If

    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        ' Query string keys are case-insensitive, so "ID" reads the same value as "id".
        Response.Redirect("ContentItemEdit.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Protected Sub grdProjects_RowDataBound(sender As Object, e As Web.UI.WebControls.GridViewRowEventArgs) Handles grdProjects.RowDataBound
        ' Only data rows carry a DataItem, so header and footer rows are skipped.
        If e.Row.DataItem IsNot Nothing Then
            Dim project As Model.Project = CType(e.Row.DataItem, Model.Project)
            e.Row.Cells(m_ColModifiedDate).Text = HttpUtility.HtmlEncode(UserSettings.FormatLocalDate(project.ModifiedDateUtc, "", False))

            ' The Content type is labelled "Form"; any type other than these three leaves the cell
            ' blank.
            If project.ProjectTypeId = Model.ProjectType.Content Then
                e.Row.Cells(m_ColProjectType).Text = Resources.Strings.Form
            ElseIf project.ProjectTypeId = Model.ProjectType.Layout Then
                e.Row.Cells(m_ColProjectType).Text = Resources.Strings.Layout
            ElseIf project.ProjectTypeId = Model.ProjectType.Dashboard Then
                e.Row.Cells(m_ColProjectType).Text = Resources.Strings.Dashboard
            Else
                e.Row.Cells(m_ColProjectType).Text = String.Empty
            End If
        End If

    End Sub

End Class
