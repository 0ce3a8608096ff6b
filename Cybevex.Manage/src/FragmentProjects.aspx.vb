' Lists the projects tied to the project given in the query string, in a grid whose rows are
' formatted as they are bound. Page_Load checks access, loads the user's folders into m_Folders,
' and binds the grid only on first load. Each row then uses those folders to decide whether the
' name links to the edit page, and maps the project type to a caption. The back button returns to
' the edit page of the same project.
Imports Microsoft.Security.Application
Imports Cybevex.Model
Imports Cybevex.Controller
Imports Talrarix.MvcControllers

Public Class FragmentProjects
    Inherits BasePage

    Private m_Folders As ContentFolderCollection

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.ContentLibrary)
        CType(Master, ManageMaster).SetPageContext(PageContexts.FragmentProjects, "")

        ' Folders are loaded on every load: a postback that changes page rebinds the grid too.
        m_Folders = ContentFolderController.GetContentFolders(UserSettings.BusinessUnit, UserSettings.UserGuid)
        If Not Page.IsPostBack Then
            BindProjects()
        End If
    End Sub

    Private Sub BindProjects()

        ' With no id in the query string the grid is never bound, so nothing is listed.
        If Request.QueryString("id") <> "" Then
            ' Select only projects where this is a child project
            odsProjects.SelectParameters("ProjectGuid").DefaultValue = Request.QueryString("id")
            grdProjects.DataBind()
        End If
    End Sub

    Protected Sub grdProjects_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdProjects.RowDataBound
        If e.Row.DataItem Is Nothing Then
            Return
        End If

        Dim project As Project = CType(e.Row.DataItem, Project)
        Dim safeTitle As String = Encoder.HtmlEncode(project.Name)

        ' A project outside any folder always gets a link; otherwise the CanEdit flag of its
        ' folder in m_Folders decides.
        If Not project.FolderGuid.HasValue OrElse m_Folders.First(Function(x) x.FolderGuid = project.FolderGuid).CanEdit Then
            e.Row.Cells(0).Text = "<a href=""ProjectEdit.aspx?id=" & Encoder.HtmlEncode(project.ProjectGuid.ToString()) & """>" & safeTitle & "</a>"
        Else
            e.Row.Cells(0).Text = safeTitle
        End If

        Select Case project.ProjectTypeId
            Case 1 'Forms
                e.Row.Cells(1).Text = Resources.Strings.Form
            Case 2 'Layout
                e.Row.Cells(1).Text = Resources.Strings.Layout
            ' Types 4 and 5 share the Fragment caption, and unknown types get an empty cell.
            Case 4, 5 ' Fragment
                e.Row.Cells(1).Text = Resources.Strings.Fragment
            Case 6 ' Dashboard
                e.Row.Cells(1).Text = Resources.Strings.Dashboard
            Case Else
                e.Row.Cells(1).Text = ""
        End Select

    End Sub


    Protected Sub btnBack_Click(sender As Object, e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("ProjectEdit.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("id")))
    End Sub

End Class
