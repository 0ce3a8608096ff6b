Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Cybevex.Common
Imports Cybevex.Controller
Imports Talrarix.MvcControllers
Imports Cybevex.Model

''' <summary>
''' Lists content items of one folder or of a saved search in a grid, with a folder tree beside it.
''' It also handles folder actions and deleting the selected items. Page state is rebuilt from the
''' query string on every request, and search criteria pass between requests through session keys.
''' </summary>
Public Class ContentLibrary
    Inherits BasePage

    ''' <summary>
    ''' Indexes into grdContentItems.Columns, so they must follow the column order in the page
    ''' markup. The check column holds the per-row delete checkboxes that btnDelete_Click reads
    ''' back.
    ''' </summary>
    Const CheckColumn As Integer = 0
    Const NameColumn As Integer = 1
    Const FolderColumn As Integer = 2
    Const ModifiedColumn As Integer = 3
    Const ModifiedByColumn As Integer = 4

    ''' <summary>
    ''' Sentinel FolderGuid value meaning "show search results" rather than a real folder. It is
    ''' compared as a string with the query string, and parsed into a Guid only to build the search
    ''' tree node.
    ''' </summary>
    Private m_SearchGuid As String = "99999999-9999-9999-9999-999999999999"
    ''' <summary>
    ''' Loaded only on the first request (Page_Load), so it is Nothing on postbacks; BindFolders
    ''' needs it loaded and RowDataBound checks it before use.
    ''' </summary>
    Private m_Folders As ContentFolderCollection
    Private m_IsSearch As Boolean
    ''' <summary>
    ''' Stays Nothing in search mode, which BindContent reads as "run the search" and the edit and
    ''' delete checks read as "not inside a folder".
    ''' </summary>
    Private m_SelectedFolder As ContentFolder

    ''' <summary>
    ''' Runs before the click handlers on a postback, so m_IsSearch and m_SelectedFolder are already
    ''' set when btnDelete_Click uses them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        CType(Master, ManageMaster).ConfirmAccess(Permissions.ContentLibrary)
        CType(Master, ManageMaster).SetPageContext(PageContexts.ContentLibrary, "")

        Form.DefaultButton = btnSearch.UniqueID

        'Add translated column headers to the gridview.
        grdContentItems.Columns(NameColumn).HeaderText = Resources.Strings.Name()
        grdContentItems.Columns(FolderColumn).HeaderText = Resources.Strings.Folder()
        grdContentItems.Columns(ModifiedColumn).HeaderText = Resources.Strings.Modified()
        grdContentItems.Columns(ModifiedByColumn).HeaderText = Resources.Strings.ModifiedBy()

        ' No FolderGuid asks the controller for the folder of Nothing; the sentinel turns on
        ' search mode and leaves the folder unset; any other value is parsed with New Guid, which
        ' throws on malformed text.
        With Request.QueryString
            Dim folderGuidValue As String = .Item("FolderGuid")
            If String.IsNullOrEmpty(folderGuidValue) Then
                m_SelectedFolder = ContentFolderController.GetContentFolder(Nothing, UserSettings.UserGuid)
            Else
                If folderGuidValue = m_SearchGuid Then
                    m_IsSearch = True
                Else
                    m_SelectedFolder = ContentFolderController.GetContentFolder(New Guid(folderGuidValue), UserSettings.UserGuid)
                End If
            End If
        End With

        ' Read-only folders lose the checkbox column entirely; in search mode the column stays and
        ' RowDataBound clears checkboxes row by row instead.
        If Not m_IsSearch AndAlso m_SelectedFolder IsNot Nothing AndAlso Not m_SelectedFolder.CanEdit Then
            grdContentItems.Columns(CheckColumn).Visible = False
        End If

        ' The lists, tree and search fields are bound only on the first request, so on a postback
        ' the values the user posted are not overwritten before the click handler reads them.
        If Not Page.IsPostBack Then
            m_Folders = ContentFolderController.GetContentFolders(UserSettings.BusinessUnit, UserSettings.UserGuid)

            ' Hidden by default and shown again at the end of Page_Load on every search request,
            ' because search results can come from many folders.
            grdContentItems.Columns(FolderColumn).Visible = False
            Page.SetFocus(txtName)
            BindFolders()
            BindContentType()
            BindCategory()
            ' Must follow BindContentType and BindCategory, since it only selects values already
            ' present in those lists.
            RememberSearchOptions()

            If Not ContentItemController.IsFullTextEnabled Then
                ltContaining.Visible = False
                txtFullText.Visible = False
            End If

            If UserSettings.HasAccess(Permissions.ContentLibrary) Then
                ' The short-circuit keeps search mode from reading FolderGuid of a Nothing folder.
                ' Edit and delete are enabled only for a real folder, not for None (Guid.Empty) or
                ' the search sentinel.
                Dim enableContentFolder As Boolean = Not m_IsSearch AndAlso m_SelectedFolder.FolderGuid <> Guid.Empty
                btnEditFolder.Enabled = enableContentFolder
                btnDeleteFolder.Enabled = enableContentFolder

                If enableContentFolder Then
                    ' The confirmation text is filled with the folder's project and content item
                    ' counts, then JavaScript-encoded so the quotes in it cannot end the
                    ' double-quoted argument of confirmDelete early.
                    btnDeleteFolder.Attributes("onClick") = String.Format(
                        "return confirmDelete(""{0}"");",
                        Microsoft.Security.Application.Encoder.JavaScriptEncode(String.Format(
                            Resources.Strings.ConfirmFolderDelete,
                            ContentFolderController.ProjectCount(m_SelectedFolder.FolderGuid),
                            ContentFolderController.ContentItemCount(m_SelectedFolder.FolderGuid))))
                End If
            Else
                btnNewFolder.Visible = False
                btnEditFolder.Visible = False
                btnDeleteFolder.Visible = False
                folderLine.Visible = False
            End If

            ' Passes Nothing in search mode, which makes BindContent use the search fields instead
            ' of a folder filter.
            BindContent(m_SelectedFolder)
        End If

        If m_IsSearch Then
            grdContentItems.Columns(FolderColumn).Visible = True
        End If
    End Sub

    Protected Sub btnNewContent_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNewContent.Click
        ' Passes the current FolderGuid on unchanged, so it may be empty or the search sentinel.
        Response.Redirect("ContentItemNew.aspx?FolderGuid=" + System.Web.HttpUtility.UrlEncode(Request.QueryString.Item("FolderGuid")))
    End Sub

    Protected Sub btnNewFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNewFolder.Click
        ' Only a real folder becomes the parent. With no folder, the None folder (Guid.Empty) or
        ' search mode, the new folder is created without a ParentId.
        If Not String.IsNullOrEmpty(Request.QueryString.Item("FolderGuid")) AndAlso
           Request.QueryString.Item("FolderGuid") <> m_SearchGuid.ToString AndAlso
           Request.QueryString.Item("FolderGuid") <> Guid.Empty.ToString Then
            Response.Redirect("ContentFolderEdit.aspx?ParentId=" + System.Web.HttpUtility.UrlEncode(Request.QueryString.Item("FolderGuid")))
        Else
            Response.Redirect("ContentFolderEdit.aspx")
        End If
    End Sub

    Protected Sub btnEditFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEditFolder.Click
        Response.Redirect("ContentFolderEdit.aspx?ID=" + System.Web.HttpUtility.UrlEncode(Request.QueryString.Item("FolderGuid")))
    End Sub

    Protected Sub btnDeleteFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDeleteFolder.Click
        ' The name is read before Delete so it can still be written to the audit log afterwards.
        Dim folderName As String = ContentFolderController.GetContentFolder(
            New Guid(Request.QueryString.Item("FolderGuid")),
             UserSettings.UserGuid).Name
        ContentFolderController.Delete(New Guid(Request.QueryString.Item("FolderGuid")))
        AuditLogger.LogEvent("Delete Content Folder", "Content Folder Guid: " & Request.QueryString.Item("FolderGuid") & " | Content Folder Name: " & folderName)
        Response.Redirect("ContentLibrary.aspx")
    End Sub

    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        ' The criteria are saved to the session, then the page redirects to the search sentinel.
        ' On that fresh request RememberSearchOptions puts the values back into the controls,
        ' BindContent reads them from there, and BindFolders adds the search node.
        Session("CLContentType") = lstContentType.SelectedValue
        Session("CLCategory") = lstCategory.SelectedValue
        Session("CLName") = txtName.Text
        Session("CLDescription") = txtDescription.Text
        Session("CLFullText") = txtFullText.Text
        Response.Redirect("ContentLibrary.aspx?FolderGuid=" + System.Web.HttpUtility.UrlEncode(m_SearchGuid.ToString))
    End Sub

    Private Sub BindContentType()
        lstContentType.Items.Clear()

        ' "-1" and "-2" are not content types. BindContent compares the selection with
        ' Model.ContentType.AllUnapproved to split the choice into an approval filter and a type
        ' filter.
        lstContentType.Items.Add(New ListItem(Resources.Strings.All(), "-1"))
        lstContentType.Items.Add(New ListItem(Resources.Strings.AllUnapproved(), "-2"))
        lstContentType.Items.Add(New ListItem(Resources.Strings.Image(), Model.ContentType.Image))
        lstContentType.Items.Add(New ListItem(Resources.Strings.Text(), Model.ContentType.UnformattedText))
        lstContentType.Items.Add(New ListItem(Resources.Strings.DocumentFragment(), Model.ContentType.DocumentFragment))
        lstContentType.Items.Add(New ListItem(Resources.Strings.Attachment(), Model.ContentType.Attachment))
    End Sub

    Private Sub BindCategory()
        lstCategory.Items.Clear()

        lstCategory.DataSource = CategoryController.GetCategories(UserSettings.BusinessUnit)
        lstCategory.DataTextField = "Name"
        lstCategory.DataValueField = "CategoryID"
        lstCategory.DataBind()
        ' Inserted after DataBind, because DataBind would otherwise replace the list items. The
        ' value 0 is also the categoryId BindContent sends when browsing a folder.
        lstCategory.Items.Insert(0, New ListItem(Resources.Strings.All(), 0))
    End Sub

    Private Sub RememberSearchOptions()
        ' A missing session key compares equal to "" in VB string comparison, so unset and empty
        ' values are both skipped.
        If Session("CLContentType") <> "" Then
            ' Without this check, a stored value that is no longer in the list (for example a
            ' removed category) would make the SelectedValue assignment throw.
            If Not lstContentType.Items.FindByValue(Session("CLContentType")) Is Nothing Then
                lstContentType.SelectedValue = Session("CLContentType")
            End If
        End If
        If Session("CLCategory") <> "" Then
            If Not lstCategory.Items.FindByValue(Session("CLCategory")) Is Nothing Then
                lstCategory.SelectedValue = Session("CLCategory")
            End If
        End If
        If Session("CLName") <> "" Then txtName.Text = Session("CLName")
        If Session("CLDescription") <> "" Then txtDescription.Text = Session("CLDescription")
        If Session("CLFullText") <> "" Then txtFullText.Text = Session("CLFullText")
    End Sub

    ''' <summary>
    ''' Fills the ObjectDataSource select parameters as default values, then binds. A Nothing folder
    ''' means a search built from the page controls; any other folder means browsing it with every
    ''' filter reset.
    ''' </summary>
    Private Sub BindContent(folder As ContentFolder)
        'Manage parameters here to avoid default value binding errors
        odsContentItems.SelectParameters("businessUnitGuid").DefaultValue = UserSettings.BusinessUnit.ToString
        odsContentItems.SelectParameters("userId").DefaultValue = UserSettings.UserGuid.ToString

        ' The approval parameter carries the "all unapproved" choice. Any other selection asks for
        ' both approval states.
        odsContentItems.SelectParameters("approval").DefaultValue = IIf(lstContentType.SelectedValue = Model.ContentType.AllUnapproved, ApprovalState.Unapproved, ApprovalState.Both)

        If folder Is Nothing Then
            ' When "all unapproved" is chosen, the type filter falls back to -1, because the
            ' approval parameter already carries that choice.
            odsContentItems.SelectParameters("contentTypeId").DefaultValue = IIf(lstContentType.SelectedValue = Model.ContentType.AllUnapproved, -1, lstContentType.SelectedValue)
            odsContentItems.SelectParameters("name").DefaultValue = txtName.Text
            odsContentItems.SelectParameters("description").DefaultValue = txtDescription.Text
            odsContentItems.SelectParameters("categoryId").DefaultValue = lstCategory.SelectedValue
            odsContentItems.SelectParameters("fullText").DefaultValue = txtFullText.Text
            ' A search sends Guid.Empty with noFolder False, while browsing the None folder sends
            ' Guid.Empty with noFolder True. The flag is what keeps these two cases apart.
            odsContentItems.SelectParameters("folderGuid").DefaultValue = Guid.Empty.ToString
            odsContentItems.SelectParameters("noFolder").DefaultValue = False
        Else
            odsContentItems.SelectParameters("contentTypeId").DefaultValue = -1
            odsContentItems.SelectParameters("name").DefaultValue = ""
            odsContentItems.SelectParameters("description").DefaultValue = ""
            odsContentItems.SelectParameters("categoryId").DefaultValue = 0
            odsContentItems.SelectParameters("fullText").DefaultValue = ""
            odsContentItems.SelectParameters("folderGuid").DefaultValue = folder.FolderGuid.ToString()
            ' For example, the None folder gives folderGuid "00000000-0000-0000-0000-000000000000"
            ' and noFolder True; a real folder gives its own guid and False.
            odsContentItems.SelectParameters("noFolder").DefaultValue = (folder.FolderGuid = Guid.Empty)
        End If

        If m_IsSearch Then
            grdContentItems.Columns(FolderColumn).Visible = True
        End If

        odsContentItems.DataBind()
    End Sub

    ''' <summary>
    ''' Needs m_Folders already loaded. Each insert goes to index 0, so the search node, when added,
    ''' ends up ahead of None, and both come ahead of the loaded folders.
    ''' </summary>
    Private Sub BindFolders()
        Dim noneFolder As New ContentFolder With {
            .BusinessUnitGuid = UserSettings.BusinessUnit,
            .FolderGuid = Guid.Empty,
            .Name = Resources.Strings.None()
        }
        m_Folders.Insert(0, noneFolder)

        ' The search node appears only when some search value is stored in the session, that is,
        ' after at least one non-empty search.
        If Session("CLContentType") <> "" Or
            Session("CLCategory") <> "" Or
            Session("CLName") <> "" Or
            Session("CLDescription") <> "" Or
            Session("CLFullText") <> "" Then

            Dim searchFolder As New ContentFolder With {
                .BusinessUnitGuid = UserSettings.BusinessUnit,
                .FolderGuid = New Guid(m_SearchGuid),
                .Name = "(" + Resources.Strings.Search() + ")"
            }

            m_Folders.Insert(0, searchFolder)
        End If

        PopulateNodes()
    End Sub

    Private Sub PopulateNodes()
        ' Guid.Empty works as the root parent, so top-level nodes are the folders whose
        ' ParentFolderGuid is Guid.Empty.
        PopulateNodesRecursive(Nothing, Guid.Empty)
        treeFolders.ExpandAll()
    End Sub

    Private Sub PopulateNodesRecursive(ByVal node As TreeNode, ByVal parentFolderGuid As Guid)
        ' Every level scans the whole list once per parent, so building the tree costs about one
        ' pass over all folders for each folder that has children scanned.
        For Each folder In m_Folders
            If folder.ParentFolderGuid = parentFolderGuid Then
                Dim newNode As New TreeNode
                newNode.Text = System.Web.HttpUtility.HtmlEncode(folder.Name)
                newNode.Value = folder.FolderGuid.ToString
                newNode.NavigateUrl = "ContentLibrary.aspx?FolderGuid=" & System.Web.HttpUtility.UrlEncode(folder.FolderGuid.ToString)
                newNode.ImageUrl = "Images/IX_FolderIcon.svg"

                If node Is Nothing Then
                    treeFolders.Nodes.Add(newNode)
                Else
                    node.ChildNodes.Add(newNode)
                End If

                ' Query values are compared with the lowercase Guid.ToString text. With no
                ' FolderGuid in the query, the None node is selected.
                If folder.FolderGuid.ToString = Request.QueryString("FolderGuid") OrElse (folder.FolderGuid = Guid.Empty And Request.QueryString("FolderGuid") = "") Then
                    newNode.Selected = True
                End If

                ' None and search are leaves. Recursing with Guid.Empty as the parent would add
                ' every top-level folder again under None, without end.
                If folder.FolderGuid = Guid.Empty OrElse folder.FolderGuid.ToString = m_SearchGuid Then
                    newNode.ImageUrl = ""
                Else
                    PopulateNodesRecursive(newNode, folder.FolderGuid)
                End If
            End If
        Next
    End Sub

    Protected Sub grdContentItems_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles grdContentItems.RowDataBound
        ' Header and footer rows have no DataItem, so only data rows are built here.
        If e.Row.DataItem IsNot Nothing Then
            Dim dataItem = DirectCast(e.Row.DataItem, ContentItem)

            Dim imageIcon As New Image
            Dim contentDetail = Microsoft.Security.Application.Encoder.HtmlEncode(dataItem.Name)
            Dim nameCtrl As New Literal
            Dim nameHtml As String = "&nbsp;"

            ' Checks run in order and stop at the first that is true: an item in no folder; the
            ' selected folder being editable; otherwise a lookup in m_Folders. That list is set
            ' only on the first request, and First throws if the item's folder is not in it.
            Dim userCanEdit = dataItem.FolderGuid = Guid.Empty OrElse
                              (m_SelectedFolder IsNot Nothing AndAlso m_SelectedFolder.CanEdit) OrElse
                              (m_Folders IsNot Nothing AndAlso
                                  m_Folders.First(Function(x) x.FolderGuid = dataItem.FolderGuid).CanEdit)

            If userCanEdit Then
                ' The leading &nbsp; separates the link from the icon. The current FolderGuid
                ' travels along so the edit page knows which folder it came from.
                nameHtml += "<a href=""ContentItemEdit.aspx?id=" & Microsoft.Security.Application.Encoder.HtmlEncode(dataItem.ContentItemGuid.ToString) & "&folder=" & Microsoft.Security.Application.Encoder.HtmlAttributeEncode(Request.QueryString("FolderGuid")) & """>" & Microsoft.Security.Application.Encoder.HtmlEncode(dataItem.Name) & "</a>"
            Else
                nameHtml = contentDetail
            End If

            Select Case dataItem.ContentTypeId
                Case Model.ContentType.Image
                    nameHtml += "<span class=""preview"" onmouseover=""preview(event, '" & dataItem.ContentItemGuid.ToString & "')"" onmouseout=""previewClose()"">[" + Resources.Strings.Preview() + "]</span>"
                    imageIcon.ImageUrl = "Images/content_image.png"
                    imageIcon.AlternateText = Resources.Strings.Image()
                Case Model.ContentType.UnformattedText
                    imageIcon.ImageUrl = "Images/content_text.png"
                    imageIcon.AlternateText = Resources.Strings.Text()
                Case Model.ContentType.DocumentFragment
                    ' Fragments and attachments open through GetFragment.ashx, with a file-name
                    ' path built from the item name and extension and the item guid in the query.
                    nameHtml += "<span onclick=""document.location='GetFragment.ashx/" + Microsoft.Security.Application.Encoder.UrlEncode(Functions.MakeValidFileName(
                        dataItem.Name)) + dataItem.Extension + "?Guid=" + dataItem.ContentItemGuid.ToString + "'"" class=""preview"">[" + Resources.Strings.Open() + "]</span>"
                    imageIcon.ImageUrl = "Images/content_fragment.png"
                    imageIcon.AlternateText = Resources.Strings.DocumentFragment()
                Case Model.ContentType.Attachment
                    nameHtml += "<span onclick=""document.location='GetFragment.ashx/" + Microsoft.Security.Application.Encoder.UrlEncode(
                        Functions.MakeValidFileName(dataItem.Name)) + dataItem.Extension +
                        "?Guid=" + dataItem.ContentItemGuid.ToString + "'"" class=""preview"">[" +
                        Resources.Strings.Open() + "]</span>"
                    imageIcon.ImageUrl = "Images/content_attachment.png"
                    imageIcon.AlternateText = Resources.Strings.Attachment()
            End Select

            ' Status flags are shown to editors only, and only the first that applies: pending
            ' approval, expired, revisions pending, then expiring soon.
            If userCanEdit Then
                If dataItem.Approved = ApprovalState.Unapproved Then
                    nameHtml += " <span style=""color:red"">" + Resources.Strings.PendingApproval + "</span>"
                ElseIf dataItem.Approved = Library.ApprovedState.NoExpired Then
                    nameHtml += " <span style=""color:red"">" + Resources.Strings.Expired + "</span>"
                ElseIf dataItem.HasUnapprovedRevisions Then
                    nameHtml += " <span style=""color:red"">" + Resources.Strings.RevisionsPendingApproval + "</span>"
                ElseIf dataItem.ExpiryDate <> DateTime.MaxValue _
                    AndAlso
                           ' DateTime.MaxValue means no expiry. If today (UTC) is the 10th,
                           ' AddDays(7) gives the 17th, so an expiry on the 16th warns and one on
                           ' the 17th does not.
                           dataItem.ExpiryDate < DateTime.UtcNow.Date.AddDays(7) Then
                    nameHtml += " <span style=""color:red"">" +
                                    String.Format(Resources.Strings.WarningExpiresOn, System.Web.HttpUtility.
                                        HtmlEncode(UserSettings.FormatLocalDate(
                                            dataItem.ExpiryDate, "d", False))) +
                                "</span>"
                End If
            End If

            nameCtrl.Text = nameHtml

            e.Row.Cells(NameColumn).Controls.Add(imageIcon)
            e.Row.Cells(NameColumn).Controls.Add(nameCtrl)

            e.Row.Cells(ModifiedColumn).Text = System.Web.HttpUtility.HtmlEncode(UserSettings.FormatLocalDate(
                dataItem.ModifiedDateUtc, "", False))

            If Not userCanEdit Then
                ' Removing the checkbox means no chkDelete value is posted for read-only rows.
                e.Row.Cells(CheckColumn).Controls.Clear()
            End If
        End If
    End Sub

    Protected Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        Dim guidArray() As String
        Dim auditDeleteString As String = ""

        ' Checkboxes that share the name chkDelete are posted as one comma-separated value. With
        ' nothing checked, Split returns a single empty string, which the next test catches.
        guidArray = Split(Request.Form.Item("chkDelete"), ",")

        'Check if there was bad data posted that cannot be parsed
        If guidArray.Length > 0 AndAlso guidArray(0).ToString <> "" Then
            For Each item In guidArray
                ' New Guid throws on any value that is not a guid, before any permission check
                ' runs.
                Dim deleteItem = ContentItemController.GetContentItem(New Guid(item))

                ' An item is deleted only if it sits in the selected folder and that folder is
                ' editable, or, in search mode, if the user can edit its folder. All other items
                ' are skipped without notice.
                If (m_SelectedFolder IsNot Nothing AndAlso m_SelectedFolder.CanEdit AndAlso
                        deleteItem.FolderGuid = m_SelectedFolder.FolderGuid) OrElse
                        (m_IsSearch AndAlso
                         ContentFolderController.UserCanEdit(deleteItem.FolderGuid, UserSettings.UserGuid)) Then
                    ContentItemController.Delete(deleteItem.ContentItemGuid)

                    auditDeleteString += deleteItem.Name + " (" + deleteItem.ContentItemGuid.ToString +
                        ", folder: " + deleteItem.FolderName + "-" + deleteItem.FolderGuid.ToString + "), "
                End If

            Next

            ' Each entry ends with ", ", so the last two characters are cut. For example, "A (g1,
            ' folder: F-g2), " becomes "A (g1, folder: F-g2)".
            If auditDeleteString <> "" Then AuditLogger.LogEvent("Delete Content Item(s)", auditDeleteString.Substring(0, Len(auditDeleteString) - 2))
        Else
            'Do not post bad data to the Audit log
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "NothingSelected", "<script type=""text/javascript"">alert('" + Resources.Strings.ContentItemDeleteMessage + "');</script>")
        End If

    End Sub
End Class
