Imports Cybevex.Model
Imports Cybevex.Controller
Imports System.Web
Imports System.Web.UI.WebControls
Imports Talrarix.MvcControllers

Partial Public Class Folders
    Inherits BasePage

    ''' <summary>
    ''' Holds the projects the user can publish, loaded by BindFolders only when a folder is
    ''' selected. GetTypeId and ContentName look up entries in it by ContentGuid, so they rely on it
    ''' being filled first.
    ''' </summary>
    Private m_ProjectCache As ProjectCollection

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        DirectCast(Master, ManageMaster).ConfirmAccess(Permissions.Publish)
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.PublishFolders, String.Empty)
        ' BindFolders runs before the button state is set. The folder list binds only on the first
        ' load, while the project groups rebind on every request that has an ID.
        BindFolders()

        ' Editing and publishing both need a selected folder, taken from the ID query value.
        btnEditFolder.Enabled = (Request.QueryString("ID") <> "")
        btnPublishProject.Enabled = (Request.QueryString("ID") <> "")
    End Sub

    Private Sub BindFolders()
        If Not Me.Page.IsPostBack Then
            rpFolders.DataSource = FolderController.GetFolders(UserSettings.BusinessUnit)
            rpFolders.DataBind()
        End If

        If Request.QueryString("ID") <> "" Then
            ' Filled before rpTemplateGroups is bound, so GetTypeId and ContentName can read it
            ' during that binding.
            m_ProjectCache = ProjectController.GetProjects(UserSettings.UserGuid, "Publish")
            rpTemplateGroups.DataSource = ProjectGroupController.GetProjectGroupsByFolder(New Guid(Request.QueryString("ID")), True)
            rpTemplateGroups.DataBind()
        End If
    End Sub

    Protected Sub btnNewFolder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNewFolder.Click
        Response.Redirect("FolderEdit.aspx")
    End Sub

    Protected Sub btnEditFolder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEditFolder.Click
        Response.Redirect("FolderEdit.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Protected Sub btnPublishProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPublishProject.Click
        Response.Redirect("PublishProject.aspx?Type=1&FolderID=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Public Function GetTypeId(content As ProjectGroup) As String
        Return m_ProjectCache(content.ContentGuid).ProjectTypeId.ToString
    End Function

    Public Function ContentId(ByVal content As ProjectGroup) As String
        Return content.ProjectGroupGuid.ToString
    End Function

    Public Function ContentName(ByVal content As ProjectGroup) As String
        ' HTML-encodes the stored project name before it is written into the page.
        Return Microsoft.Security.Application.Encoder.HtmlEncode(m_ProjectCache(content.ContentGuid).Name)
    End Function

    Protected Sub rpFolders_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpFolders.ItemDataBound
        ' Header, footer and separator items carry no Folder data item, so only Item and
        ' AlternatingItem rows are handled.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            ' The row whose GUID string equals the ID query value gets the extra
            ' SelectLinkSelected class.
            If CType(e.Item.DataItem, Folder).FolderGuid.ToString = Request.QueryString("ID") Then
                Dim ctlLink As HyperLink = CType(e.Item.FindControl("lnk"), HyperLink)
                ctlLink.CssClass &= " SelectLinkSelected"
            End If

            Dim ctlMyLink As HyperLink = CType(e.Item.FindControl("lnk"), HyperLink)
            ' Appends the folder GUID to whatever NavigateUrl the link already holds.
            ctlMyLink.NavigateUrl &= CType(e.Item.DataItem, Folder).FolderGuid.ToString
        End If
    End Sub
End Class
