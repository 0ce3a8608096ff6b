#Region " Imports "

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Talrarix.MvcControllers
Imports Cybevex.Model

#End Region

Partial Public Class Projects
    Inherits BasePage

#Region " Class Members "

    ''' <summary>
    ''' Fixed sentinel compared with the FolderGuid query value to switch the page into search mode;
    ''' it is also the key of the "(Search)" pseudo-folder node that BindFolders puts in the tree.
    ''' </summary>
    Private m_SearchGuid As String = "99999999-9999-9999-9999-999999999999"
    ''' <summary>
    ''' Filled only on the first request in Page_Load. On postbacks it stays Nothing until
    ''' grdProjects_RowDataBound loads it on demand.
    ''' </summary>
    Private m_Folders As ContentFolderCollection
    Private m_IsSearch As Boolean
    ''' <summary>
    ''' Stays Nothing in search mode, which is what makes BindProjects choose GetProjects instead of
    ''' GetProjectsByFolder.
    ''' </summary>
    Private m_SelectedFolder As ContentFolder

#End Region

#Region " Event Handlers "

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        CType(Master, ManageMaster).ConfirmAccess(Permissions.Design)
        CType(Master, ManageMaster).SetPageContext(PageContexts.Projects, "")
        ' Header indexes 0 to 3 match the column constants below. They are set on every request,
        ' postbacks included.
        grdProjects.Columns(0).HeaderText = Resources.Strings.ProjectName
        grdProjects.Columns(1).HeaderText = Resources.Strings.Type
        grdProjects.Columns(2).HeaderText = Resources.Strings.Modified
        grdProjects.Columns(3).HeaderText = Resources.Strings.ModifiedBy

        Me.SetFocus(txtName)
        ' Pressing Enter anywhere in the form submits the search.
        Me.Form.DefaultButton = btnSearch.UniqueID

        ' The query value chooses one of three modes. Empty asks the controller for the folder
        ' with a Nothing key. The sentinel turns on search mode and leaves m_SelectedFolder as
        ' Nothing. Any other value is parsed with New Guid, which throws FormatException if the
        ' text is not a GUID.
        Dim _id = Request.QueryString("FolderGuid")
        If String.IsNullOrEmpty(_id) Then
            m_SelectedFolder = Cybevex.Controller.ContentFolderController.GetContentFolder(Nothing, UserSettings.UserGuid)
        ElseIf _id = m_SearchGuid Then
            m_IsSearch = True
        Else
            m_SelectedFolder = Cybevex.Controller.ContentFolderController.GetContentFolder(New Guid(_id), UserSettings.UserGuid)
        End If

        ' Tree building, control visibility and the first grid bind happen only on the initial
        ' GET. Later postbacks rely on the controls' own state.
        If Not Page.IsPostBack Then
            m_Folders = Controller.ContentFolderController.GetContentFolders(UserSettings.BusinessUnit, UserSettings.UserGuid)
            BindFolders()

            If Not Controller.ContentItemController.IsFullTextEnabled Then
                ltContaining.Visible = False
                txtFullText.Visible = False
            End If

            If UserSettings.HasAccess(Permissions.Design) Then
                ' Edit and delete stay disabled for the search pseudo-folder and for the
                ' Guid.Empty root. AndAlso stops the check early in search mode, so the Nothing
                ' m_SelectedFolder is never dereferenced there.
                Dim _canEdit = Not m_IsSearch AndAlso Not m_SelectedFolder.FolderGuid = System.Guid.Empty
                btnEditFolder.Enabled = _canEdit
                btnDeleteFolder.Enabled = _canEdit

                If _canEdit Then
                    ' The confirmation text includes the folder's project and content-item counts.
                    ' It is JavaScript-encoded so it fits inside the double-quoted literal. When
                    ' confirmDelete returns false, the click's postback is cancelled.
                    btnDeleteFolder.Attributes("onClick") = String.Format(
                         "return confirmDelete(""{0}"");",
                         Microsoft.Security.Application.Encoder.JavaScriptEncode(
                            String.Format(
                            Cybevex.Manage.Resources.Strings.ConfirmFolderDelete,
                            Cybevex.Controller.ContentFolderController.ProjectCount(m_SelectedFolder.FolderGuid),
                            Cybevex.Controller.ContentFolderController.ContentItemCount(m_SelectedFolder.FolderGuid))))

                End If
            Else
                btnNewFolder.Visible = False
                btnEditFolder.Visible = False
                btnDeleteFolder.Visible = False

                folderLine.Visible = False
            End If
            BindProjects(m_SelectedFolder)
        End If
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' The criteria are kept in session so they survive the redirect. BindFolders and
        ' RememberSearchOptions read them back on the next load.
        Session("PName") = txtName.Text
        Session("PFullText") = txtFullText.Text
        Session("PType") = lstType.SelectedValue
        ' With no name, no full text and type 0, the user goes back to the default folder view.
        ' Any other criterion redirects to the sentinel URL, which turns on search mode.
        If String.IsNullOrEmpty(txtName.Text) AndAlso String.IsNullOrEmpty(txtFullText.Text) AndAlso lstType.SelectedValue = 0 Then
            Response.Redirect("Projects.aspx")
        Else
            Response.Redirect("Projects.aspx?FolderGuid=" & HttpUtility.UrlEncode(m_SearchGuid.ToString()))
        End If
    End Sub

    Protected Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        ' Passes the current ID and FolderGuid query values on to the import page unchanged.
        Response.Redirect("ProjectImport.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")) & "&FolderGuid=" & HttpUtility.UrlEncode(Request.QueryString("FolderGuid")))
    End Sub
#End Region

    ''' <summary>
    ''' Refills the search controls from session. Only non-empty stored values overwrite what the
    ''' controls already hold.
    ''' </summary>
    Private Sub RememberSearchOptions()
        If Session("PName") <> "" Then
            txtName.Text = Session("PName")
        End If

        If Session("PFullText") <> "" Then
            txtFullText.Text = Session("PFullText")
        End If

        If Session("PType") <> "" Then
            lstType.SelectedValue = Session("PType")
        End If
    End Sub

    ''' <summary>
    ''' Builds the data source's select parameters from the current filter controls and then binds
    ''' the grid, which runs the select. Parameters are added, not replaced, so this runs once per
    ''' request in the code shown.
    ''' </summary>
    Private Sub BindProjects(ByVal contentFolder As Cybevex.Model.ContentFolder)

        Dim _TextParameter As New System.Web.UI.WebControls.Parameter("searchString", System.Data.DbType.String, txtName.Text)
        ' Keeps an empty search box as an empty string rather than null when it reaches the select
        ' method.
        _TextParameter.ConvertEmptyStringToNull = False
        odsProjects.SelectParameters.Add(_TextParameter)

        _TextParameter = New System.Web.UI.WebControls.Parameter("fullText", System.Data.DbType.String, txtFullText.Text)
        _TextParameter.ConvertEmptyStringToNull = False
        odsProjects.SelectParameters.Add(_TextParameter)

        odsProjects.SelectParameters.Add(New System.Web.UI.WebControls.Parameter("userGuid", System.Data.DbType.Object, UserSettings.UserGuid.ToString))
        ' The nonPurchasedOnly filter is always off on this page.
        odsProjects.SelectParameters.Add(New System.Web.UI.WebControls.Parameter("nonPurchasedOnly", System.Data.DbType.Boolean, "False"))
        odsProjects.SelectParameters.Add(New System.Web.UI.WebControls.Parameter("projectTypeId", System.Data.DbType.Object, lstType.SelectedValue))

        ' Nothing, as in search mode, means an unfiltered GetProjects. A folder adds folderGuid
        ' and switches to GetProjectsByFolder.
        If contentFolder Is Nothing Then
            odsProjects.SelectMethod = "GetProjects"
        Else
            odsProjects.SelectMethod = "GetProjectsByFolder"
            odsProjects.SelectParameters.Add(New System.Web.UI.WebControls.Parameter("folderGuid", System.Data.DbType.Object, contentFolder.FolderGuid.ToString))
        End If

        grdProjects.DataBind()
    End Sub

    Protected Sub grdProjects_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdProjects.RowDataBound
        ' Header, footer and pager rows have no DataItem, so they are skipped.
        If e.Row.DataItem IsNot Nothing Then
            Dim _item = DirectCast(e.Row.DataItem, Project)
            ' Loaded on demand because on postbacks, such as paging, Page_Load does not fill
            ' m_Folders.
            If m_Folders Is Nothing Then m_Folders = Controller.ContentFolderController.GetContentFolders(UserSettings.BusinessUnit, UserSettings.UserGuid)
            ' The name becomes a link to the editor in three cases: the project has no folder, the
            ' selected folder is editable, or the project's own folder is editable. The OrElse
            ' order means First runs only when both earlier tests fail. First requires the
            ' project's folder to be present in m_Folders; otherwise it throws
            ' InvalidOperationException.
            If Not _item.FolderGuid.HasValue OrElse (m_SelectedFolder IsNot Nothing AndAlso m_SelectedFolder.CanEdit) OrElse m_Folders.First(Function(x) x.FolderGuid = _item.FolderGuid).CanEdit Then
                ' The name is HTML-encoded because Cell.Text renders as raw markup.
                e.Row.Cells(0).Text = "<a href=""ProjectEdit.aspx?id=" & _item.ProjectGuid.ToString & """>" & System.Web.HttpUtility.HtmlEncode(_item.Name) & "</a>"
            Else
                e.Row.Cells(0).Text = System.Web.HttpUtility.HtmlEncode(_item.Name)
            End If
            e.Row.Cells(2).Text = System.Web.HttpUtility.HtmlEncode(UserSettings.FormatLocalDate(_item.ModifiedDateUtc, "", False))
            ' Maps the type id to a label. Both fragment types share one label, and unknown types
            ' get an empty cell.
            Select Case _item.ProjectTypeId
                Case ProjectType.Content
                    e.Row.Cells(1).Text = Resources.Strings.Form
                Case ProjectType.Layout
                    e.Row.Cells(1).Text = Resources.Strings.Layout
                Case ProjectType.FragmentPage, ProjectType.FragmentPortion
                    e.Row.Cells(1).Text = Resources.Strings.Fragment
                Case ProjectType.Dashboard
                    e.Row.Cells(1).Text = Resources.Strings.Dashboard
                Case Else
                    e.Row.Cells(1).Text = String.Empty
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Positions of the grid columns, matching the indexes used in Page_Load and
    ''' grdProjects_RowDataBound.
    ''' </summary>
    Private Const m_ColProjectName As Integer = 0
    Private Const m_ColProjectType As Integer = 1
    Private Const m_ColModifiedDate As Integer = 2
    Private Const m_ColModifiedBy As Integer = 3

    Protected Sub grdProjects_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles grdProjects.PageIndexChanging
        ' Chooses the select method again on page change, from the search flag that Page_Load
        ' derived from the query string.
        If m_IsSearch Then
            odsProjects.SelectMethod = "GetProjects"
        Else
            odsProjects.SelectMethod = "GetProjectsByFolder"
        End If
    End Sub

    Protected Sub btnNewFolder_Click(sender As Object, e As EventArgs) Handles btnNewFolder.Click
        Dim _id = Request.QueryString("FolderGuid")
        ' At the top level (no id, the search sentinel or Guid.Empty), no ParentId is sent.
        ' Otherwise the current folder becomes the new folder's parent.
        If String.IsNullOrEmpty(_id) OrElse _id = m_SearchGuid.ToString OrElse _id = Guid.Empty.ToString Then
            Response.Redirect("ContentFolderEdit.aspx?Source=Projects")
        Else
            Response.Redirect("ContentFolderEdit.aspx?ParentId=" & HttpUtility.UrlEncode(Request.QueryString("FolderGuid")) & "&Source=Projects")
        End If
    End Sub

    Protected Sub btnEditFolder_Click(sender As Object, e As EventArgs) Handles btnEditFolder.Click
        Response.Redirect("ContentFolderEdit.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("FolderGuid")) & "&Source=Projects")

    End Sub

    Protected Sub btnDeleteFolder_Click(sender As Object, e As EventArgs) Handles btnDeleteFolder.Click
        ' The folder is read again and CanEdit is checked on the server, so deleting does not
        ' depend on the button's client-side state. The name is read before the delete so the
        ' audit entry can still include it.
        Dim _folder = Controller.ContentFolderController.GetContentFolder(New Guid(Request.QueryString("FolderGuid")), UserSettings.UserGuid)
        If Not _folder.CanEdit Then
            Response.Redirect("Projects.aspx")
            Return
        End If
        Controller.ContentFolderController.Delete(New Guid(Request.QueryString("FolderGuid")))
        AuditLogger.LogEvent("Delete Content Folder", "Content Folder Guid: " & Request.QueryString("FolderGuid") & " | Content Folder Name: " & _folder.Name)
        Response.Redirect("Projects.aspx")
    End Sub

#Region " TreeView databinding "
    ''' <summary>
    ''' Adds a "None" root with Guid.Empty at index 0. When any search criterion is stored, it also
    ''' inserts the search pseudo-folder ahead of the root, so the search node is listed first, and
    ''' restores the search controls.
    ''' </summary>
    Private Sub BindFolders()

        Dim root = New Cybevex.Model.ContentFolder()
        root.BusinessUnitGuid = UserSettings.BusinessUnit
        root.FolderGuid = Guid.Empty
        root.Name = Resources.Strings.None

        m_Folders.Insert(0, root)


        If Session("PName") <> "" OrElse Session("PFullText") <> "" OrElse Session("PType") Then
            Dim newFolder As New Cybevex.Model.ContentFolder()
            newFolder.BusinessUnitGuid = UserSettings.BusinessUnit
            newFolder.FolderGuid = New Guid(m_SearchGuid)
            newFolder.Name = "(" & Resources.Strings.Search & ")"

            m_Folders.Insert(0, newFolder)

            RememberSearchOptions()
        End If


        PopulateNodes()


    End Sub

    Private Sub PopulateNodes()
        ' Starts at Guid.Empty, so only folders whose parent is Guid.Empty become top-level nodes.
        ' The whole tree is then expanded.
        PopulateNodesRecursive(Nothing, Guid.Empty)
        treeFolders.ExpandAll()
    End Sub

    ''' <summary>
    ''' Scans the full folder list once for each level and attaches each folder whose parent
    ''' matches. Each node links back to this page with its own FolderGuid.
    ''' </summary>
    Private Sub PopulateNodesRecursive(ByVal node As System.Web.UI.WebControls.TreeNode, ByVal parentFolderGuid As Guid)
        For Each folder As Cybevex.Model.ContentFolder In m_Folders
            If folder.ParentFolderGuid = parentFolderGuid Then
                Dim newNode As New System.Web.UI.WebControls.TreeNode()
                newNode.Text = System.Web.HttpUtility.HtmlEncode(folder.Name)
                newNode.Value = folder.FolderGuid.ToString()
                newNode.NavigateUrl = "Projects.aspx?FolderGuid=" & System.Web.HttpUtility.UrlEncode(folder.FolderGuid.ToString())
                newNode.ImageUrl = "Images/IX_FolderIcon.svg"

                If node Is Nothing Then
                    treeFolders.Nodes.Add(newNode)
                Else
                    node.ChildNodes.Add(newNode)
                End If

                ' And binds tighter than OrElse. This reads as "matches the query" OrElse ("is the
                ' root" And "the query is empty"), so with no FolderGuid the None root is
                ' selected.
                If folder.FolderGuid.ToString() = Request.QueryString("FolderGuid") OrElse folder.FolderGuid = System.Guid.Empty And Request.QueryString("FolderGuid") = "" Then
                    newNode.Selected = True
                End If

                ' The root and search nodes get no icon and are not recursed into. Recursing from
                ' the root would search for Guid.Empty children again, rebuilding the top level
                ' without end.
                If folder.FolderGuid = Guid.Empty OrElse folder.FolderGuid.ToString() = m_SearchGuid Then
                    newNode.ImageUrl = ""
                Else
                    PopulateNodesRecursive(newNode, folder.FolderGuid)
                End If
            End If
        Next
    End Sub

#End Region

End Class
