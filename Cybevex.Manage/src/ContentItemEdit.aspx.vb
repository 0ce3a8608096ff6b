' Drives the edit page for a single content-library item, which may be an attachment, a document
' fragment, an image or a plain-text item, and handles both creating and editing it. The page load
' checks access, works out the content type from the loaded item or the query string, shapes the
' form for that type and, on the first request only, fills the folder, category and location lists
' before copying the item into them. Saving writes the item record first, then any new bytes or
' text to the library provider under the item's Guid, writes an audit entry and redirects back to
' this page with a Saved flag. The shared fields hold the loaded item and its type for the save
' and back handlers, and the image's pixel size for the resize script.
Imports Cybevex.Model
Imports Talrarix.MvcControllers
Imports System.IO
Imports System.Drawing
Imports System.Web
Imports System.Web.UI.WebControls

Public Class ContentItemEdit
    Inherits BasePage

    ''' <summary>
    ''' Set only when the query string carries an ID; GoBack relies on it being Nothing for new
    ''' items.
    ''' </summary>
    Dim m_Content As ContentItem
    ''' <summary>
    ''' Taken from the loaded item, otherwise from the numeric Type query value, and
    ''' DocumentFragment when neither is given; every handler branches on it.
    ''' </summary>
    Dim m_ContentType As Cybevex.Model.ContentType
    ''' <summary>
    ''' Image pixel sizes, read in BindContentItem and exposed by OriginalWidth/OriginalHeight; they
    ''' stay 0 for non-images, on postbacks and when the bytes fail to decode.
    ''' </summary>
    Dim m_Width As Integer
    Dim m_Height As Integer

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.ContentLibrary)

        ' Checks access for an existing item before anything else uses it: the item must belong to
        ' the user's business unit and its folder must be editable by the user.
        If Request.QueryString("ID") <> "" Then
            m_Content = Cybevex.Controller.ContentItemController.GetContentItem(New Guid(Request.QueryString("ID")), UserSettings.UserGuid)

            If m_Content.BusinessUnitGuid <> UserSettings.BusinessUnit OrElse
                Not Controller.ContentFolderController.UserCanEdit(m_Content.FolderGuid, UserSettings.UserGuid) Then
                CType(Master, ManageMaster).AccessDenied()
            End If

            ' A Saved=1 request for an existing item is sent straight back to the library for the
            ' item's folder.
            If Request("Saved") = "1" Then
                GoBack()
            End If

            m_ContentType = m_Content.ContentTypeId
        ElseIf Request.QueryString("Type") = "" Then
            m_ContentType = Cybevex.Model.ContentType.DocumentFragment
        Else
            m_ContentType = CType(CInt(Request.QueryString("Type")), Cybevex.Model.ContentType)
        End If

        ' Each type shows only the form rows and validators it needs: text items hide the location
        ' and upload rows and show the text box, while images get the scale row whose blur runs
        ' the client resize script.
        Select Case m_ContentType
            Case Model.ContentType.Attachment
                CType(Master, ManageMaster).SetPageContext(PageContexts.AttachmentEdit, "")
                Me.lblNewBinary.Text = Resources.Strings.UploadNewAttachment
            Case Model.ContentType.DocumentFragment
                CType(Master, ManageMaster).SetPageContext(PageContexts.DocumentFragmentEdit, "")
                Me.lblNewBinary.Text = Resources.Strings.UploadNewFragment
                Me.valFileFormat.Enabled = True
            Case Model.ContentType.Image
                CType(Master, ManageMaster).SetPageContext(PageContexts.ImageEdit, "")
                Me.lblNewBinary.Text = Resources.Strings.UploadNewImage
                trScale.Visible = True
                Me.txtScale.Attributes.Add("onblur", "resizeImage()")
                Me.valScale.Enabled = True
            Case Model.ContentType.UnformattedText
                CType(Master, ManageMaster).SetPageContext(PageContexts.TextItemEdit, "")
                trLocation.Visible = False
                trNewBinary.Visible = False
                trText.Visible = True
        End Select

        msg.Visible = False
        Me.valName.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Name)
        ' For a new item the upload label gets a leading asterisk to mark the file as required.
        If Request.QueryString("ID") = "" Then Me.lblNewBinary.Text = "*" + Me.lblNewBinary.Text

        ' Binding happens on the first request only; on postbacks the lists keep their items and
        ' selections through view state. The lists must be bound before BindContentItem, which
        ' selects values inside them.
        If Not Page.IsPostBack Then
            txtDescription.Attributes.Add("style", "width:400px")
            txtText.Attributes.Add("style", "width:400px")

            If Request.QueryString("Saved") = "1" Then
                DisplayMessage(Resources.Strings.MsgSaved, False)
            ElseIf Request.QueryString("Saved") = "2" Then
                DisplayMessage(Resources.Strings.MsgSavedVersion, False)
            End If

            If Request.QueryString("ID") = "" Then
                btnDelete.Visible = False
                litProjects.Visible = False
                btnProjects.Visible = False
                btnVersions.Visible = False
            End If

            ' When data encryption is switched on globally, the related-projects button stays
            ' hidden even for existing items.
            If Controller.GlobalOptionsController.GetEncryptData(False) Then
                btnProjects.Visible = False
            End If

            BindFolder()
            BindCategory()
            BindLocation()
            BindContentItem()

        End If
    End Sub

    Private Sub BindCategory()
        Me.lstCategory.Items.Clear()
        Me.lstCategory.DataSource = Controller.CategoryController.GetCategories(UserSettings.BusinessUnit)
        Me.lstCategory.DataTextField = "Name"
        Me.lstCategory.DataValueField = "CategoryID"
        lstCategory.DataBind()
        ' The blank first entry has value 0, so saving with no category picked stores CategoryId 0
        ' through CInt.
        lstCategory.Items.Insert(0, New ListItem("", CStr(0)))
    End Sub

    Private Sub BindLocation()
        Me.lstLocation.Items.Clear()
        ' Both text and value are the provider name, which is what gets stored as the item's
        ' ProviderName and what IsLink and SupportsVersioning are asked about.
        Me.lstLocation.DataSource = Cybevex.Library.LibraryService.Providers
        Me.lstLocation.DataTextField = "Name"
        Me.lstLocation.DataValueField = "Name"
        lstLocation.DataBind()
    End Sub

    Private Sub BindFolder()
        Me.lstFolder.Items.Clear()
        Me.lstFolder.DataSource = Controller.ContentFolderController.GetContentFoldersByUser(UserSettings.BusinessUnit, UserSettings.UserGuid)
        Me.lstFolder.DataTextField = "Name"
        Me.lstFolder.DataValueField = "FolderGuid"
        lstFolder.DataBind()
        ' The None entry carries Guid.Empty as its value so the New Guid call at save time always
        ' succeeds.
        lstFolder.Items.Insert(0, New ListItem(Resources.Strings.None, Guid.Empty.ToString))
    End Sub

    Private Sub BindContentItem()
        If Request.QueryString("ID") <> "" Then
            txtName.Text = m_Content.Name
            txtDescription.Text = m_Content.Description
            txtLink.Text = m_Content.ReferenceId
            ' Each stored value is selected only if the list contains it, because setting
            ' SelectedValue to a value that is not in the list throws.
            If Me.lstCategory.Items.FindByValue(CStr(m_Content.CategoryId)) IsNot Nothing Then lstCategory.SelectedValue = CStr(m_Content.CategoryId)
            If Me.lstLocation.Items.FindByValue(m_Content.ProviderName) IsNot Nothing Then lstLocation.SelectedValue = m_Content.ProviderName
            If Me.lstFolder.Items.FindByValue(m_Content.FolderGuid.ToString) IsNot Nothing Then lstFolder.SelectedValue = m_Content.FolderGuid.ToString

            Select Case m_Content.ContentTypeId
                Case Model.ContentType.Attachment, Model.ContentType.DocumentFragment
                    ' Whether the selected provider is a link decides between the upload row and
                    ' the reference field; the download link gets the item's file name, made valid
                    ' and URL-encoded, plus its extension, with the Guid passed as a query value.
                    ConfigureIsLink(Library.LibraryService.IsLink(lstLocation.SelectedValue))
                    lnkDownload.Visible = True
                    lnkDownload.HRef &= "/" & Microsoft.Security.Application.Encoder.UrlEncode(Common.Functions.MakeValidFileName(m_Content.Name)) & m_Content.Extension & "?Guid=" & Microsoft.Security.Application.Encoder.HtmlAttributeEncode(Request.QueryString("ID"))
                    If m_Content.ContentTypeId = Model.ContentType.Attachment Then
                        lnkDownload.InnerText = Resources.Strings.DownloadExistingAttachment
                    Else
                        lnkDownload.InnerText = Resources.Strings.DownloadExistingFragment
                    End If

                    If Not Library.LibraryService.SupportsVersioning(lstLocation.SelectedValue) Then
                        btnVersions.Visible = False
                    End If
                Case Model.ContentType.Image
                    ConfigureIsLink(Library.LibraryService.IsLink(lstLocation.SelectedValue))
                    imgDisplay.Visible = True
                    ' The modified time is appended as v, so a changed image gets a new URL. For
                    ' example, editing the image changes ModifiedDateUtc and the browser fetches
                    ' the new picture instead of reusing the old one.
                    imgDisplay.Src &= Microsoft.Security.Application.Encoder.HtmlAttributeEncode(Request.QueryString("ID")) & "&v=" & Server.UrlEncode(m_Content.ModifiedDateUtc.ToString)
                    txtScale.Text = CStr(m_Content.SizeScale)
                    ' Loads the current bytes only to read the pixel size; if decoding throws, the
                    ' empty Catch leaves both sizes at 0 and no resize script is registered.
                    Dim imageBytes As Byte() = Library.LibraryService.GetData(m_Content.ProviderName, Request.QueryString("ID"), m_Content.ReferenceId, DateTime.MaxValue)

                    If imageBytes IsNot Nothing AndAlso imageBytes.Length > 0 Then
                        Dim ms As MemoryStream = New MemoryStream(imageBytes)
                        Try
                            Dim pic As Bitmap = New Bitmap(ms)
                            m_Height = pic.Height
                            m_Width = pic.Width
                            pic.Dispose()

                            ClientScript.RegisterStartupScript(Me.GetType(), "init", "resizeImage();", True)
                        Catch
                        End Try
                    End If

                    If Not Library.LibraryService.SupportsVersioning(lstLocation.SelectedValue) Then
                        btnVersions.Visible = False
                    End If
                Case Model.ContentType.UnformattedText
                    ' Text items are read from the same fixed provider name that the save handler
                    ' assigns to every text item.
                    txtText.Text = Library.LibraryService.GetText("Cybevex", Request.QueryString("ID"), DateTime.MaxValue)
            End Select
        Else
            ' A new item starts in the folder given by the folder query value, but only if the
            ' user can see that folder in the list.
            If Request.QueryString("folder") <> "" Then
                If Me.lstFolder.Items.FindByValue(Request.QueryString("folder")) IsNot Nothing Then
                    Me.lstFolder.SelectedValue = Request.QueryString("folder")
                End If
            End If
        End If
    End Sub

    Public Function OriginalWidth() As Integer
        Return m_Width
    End Function

    Public Function OriginalHeight() As Integer
        Return m_Height
    End Function

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Images also pass IsImageInvalid, which shows its own warning, so an invalid image stops
        ' the save before anything is written.
        If Me.Page.IsValid AndAlso (m_ContentType <> Model.ContentType.Image OrElse Not IsImageInvalid()) Then
            Dim contentItem As New ContentItem

            If Request.QueryString("ID") = "" Then
                ' A new non-text item needs an uploaded file unless its provider is a link;
                ' otherwise a warning for that type is shown and nothing is saved.
                If m_ContentType <> Model.ContentType.UnformattedText AndAlso (Not fileSelecter.HasFile And Not Library.LibraryService.IsLink(lstLocation.SelectedValue)) Then
                    Select Case m_ContentType
                        Case Model.ContentType.Attachment
                            DisplayMessage(Resources.Strings.MsgNoAttachment, True)
                        Case Model.ContentType.DocumentFragment
                            DisplayMessage(Resources.Strings.MsgNoFragment, True)
                        Case Model.ContentType.Image
                            DisplayMessage(Resources.Strings.MsgNoImage, True)
                    End Select
                    Exit Sub
                End If

                contentItem.ContentItemGuid = Guid.NewGuid
                contentItem.BusinessUnitGuid = UserSettings.BusinessUnit
            Else
                ' An existing item is reloaded from the store, so fields the form does not show
                ' keep their stored values.
                contentItem = Cybevex.Controller.ContentItemController.GetContentItem(New Guid(Request.QueryString("ID")), True)
            End If

            Dim oldName As String = contentItem.Name
            contentItem.Name = txtName.Text.Trim
            contentItem.Description = txtDescription.Text
            contentItem.CategoryId = CInt(lstCategory.SelectedValue)
            contentItem.ContentTypeId = m_ContentType
            contentItem.FolderGuid = New Guid(lstFolder.SelectedValue)

            ' The name is checked against the business unit, together with the item's own Guid,
            ' before Update, so a clash leaves the store untouched.
            If Not Controller.ContentItemController.ConfirmUniqueName(contentItem.BusinessUnitGuid, contentItem.ContentItemGuid, contentItem.Name) Then
                DisplayMessage(String.Format(Resources.Strings.MsgNameInUse, txtName.Text), True)
                Exit Sub
            End If

            If m_ContentType = Model.ContentType.UnformattedText Then
                contentItem.ProviderName = "Cybevex"
                contentItem.ReferenceId = ""
            Else
                contentItem.ProviderName = lstLocation.SelectedValue
                contentItem.ReferenceId = txtLink.Text
            End If

            If m_ContentType = Model.ContentType.Image Then
                ' A blank or non-positive scale falls back to 100, which is also written back to
                ' the box. For example, "50" stores 50 and "0" stores 100.
                If txtScale.Text.Trim <> "" AndAlso CInt(txtScale.Text) > 0 Then
                    contentItem.SizeScale = CDbl(txtScale.Text)
                Else
                    contentItem.SizeScale = 100
                    txtScale.Text = CStr(100)
                End If
            End If

            ' The record is saved before the content, and the content is then written under the
            ' item's Guid string.
            Controller.ContentItemController.Update(contentItem)

            ' Builds the audit suffix only on a rename. For example, renaming "Logo" to "Logo v2"
            ' gives " | Old Content Item Name: Logo", while a new item or an unchanged name gives
            ' an empty string.
            oldName = CStr(IIf(String.IsNullOrEmpty(oldName) OrElse String.Equals(oldName, contentItem.Name), "", " | Old Content Item Name: " & oldName))

            Dim wasUpdated As Boolean = False
            If m_ContentType = Model.ContentType.UnformattedText Then
                ' The hidden flag is set by txtText_TextChanged, which runs before the click
                ' handler on the same postback, so text is only rewritten when the user changed
                ' it.
                If hidTextChanged.Value = "1" Then
                    Library.LibraryService.UpdateText(contentItem.ProviderName, contentItem.ContentItemGuid.ToString, txtText.Text, UserSettings.UserGuid, txtComment.Text)
                    wasUpdated = True
                End If
            ElseIf fileSelecter.HasFile And Not Library.LibraryService.IsLink(contentItem.ProviderName) Then
                Library.LibraryService.UpdateData(contentItem.ProviderName, contentItem.ContentItemGuid.ToString, fileSelecter.FileBytes, Common.Functions.SafeGetExtension(fileSelecter.FileName), UserSettings.UserGuid, txtComment.Text)
                wasUpdated = True
            End If

            AuditLogger.LogEvent(CStr(IIf(Request.QueryString("ID") = "", "Create Content Item", "Edit Content Item")), "Content Item Guid: " & contentItem.ContentItemGuid.ToString & " | Content Item Name: " & contentItem.Name & oldName & " | Content Folder Guid: " & lstFolder.SelectedValue)

            ' When content changed and content approval is on, the page reloads with Saved=2 to
            ' show the saved-version message and skips updating project versions. Otherwise,
            ' changed content updates the versions of projects that use the item before
            ' redirecting with Saved=1.
            If wasUpdated AndAlso Controller.GlobalOptionsController.GetContentApproval(UserSettings.BusinessUnit, False) Then
                Response.Redirect("ContentItemEdit.aspx?Saved=2&ID=" & HttpUtility.UrlEncode(contentItem.ContentItemGuid.ToString) & "&folder=" & HttpUtility.UrlEncode(Request("folder")))
            Else
                If wasUpdated Then
                    Controller.ProjectController.UpdateProjectVersionsByContentItem(contentItem.ContentItemGuid, UserSettings.BusinessUnit, UserSettings.UserGuid, String.Format(Resources.Strings.ContentUpdateComment, contentItem.Name))
                End If

                Response.Redirect("ContentItemEdit.aspx?Saved=1&ID=" & HttpUtility.UrlEncode(contentItem.ContentItemGuid.ToString) & "&folder=" & HttpUtility.UrlEncode(Request("folder")))
            End If
        End If
    End Sub

    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        ' Deletes, then logs using the name still in the text box, then returns to the library
        ' root without a folder.
        Controller.ContentItemController.Delete(New Guid(Request.QueryString("ID")))
        AuditLogger.LogEvent("Delete Content Item", "Content Item Guid: " & Request.QueryString("ID") & " | Content Item Name: " & txtName.Text.Trim)

        Response.Redirect("ContentLibrary.aspx")
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        GoBack()
    End Sub

    Protected Sub btnProjects_Click(sender As Object, e As EventArgs) Handles btnProjects.Click
        Response.Redirect("RelatedProjects.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Private Sub DisplayMessage(message As String, warning As Boolean)
        msg.Visible = True
        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    ''' <summary>
    ''' Returns True and shows a warning when an uploaded file's extension is not allowed, or when a
    ''' link provider is chosen with an empty reference. With no upload and a non-link provider it
    ''' returns False, leaving the missing-file case to the save handler.
    ''' </summary>
    Private Function IsImageInvalid() As Boolean
        If fileSelecter.HasFile Then
            ' BinarySearch only works because this list is in ascending order; any new extension
            ' must be inserted in sorted position.
            Dim allowedExtensions As ArrayList = New ArrayList(Split(".bmp,.emf,.gif,.jpeg,.jpg,.png,.rle,.tiff,.wmf", ","))
            Dim ext As String = Common.Functions.SafeGetExtension(Me.fileSelecter.FileName)
            If (allowedExtensions.BinarySearch(ext, New CaseInsensitiveComparer()) < 0) Then
                DisplayMessage(Resources.Strings.MsgInvalidImage, True)
                Return True
            End If
        ElseIf Library.LibraryService.IsLink(lstLocation.SelectedValue) Then
            If txtLink.Text <> "" Then
                Return False
            End If
            DisplayMessage(Resources.Strings.MsgNoImage, True)
            Return True
        End If

        Return False
    End Function

    Protected Sub lstLocation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstLocation.SelectedIndexChanged
        ConfigureIsLink(Library.LibraryService.IsLink(lstLocation.SelectedValue))
    End Sub

    ''' <summary>
    ''' For link providers the reference field replaces the upload row and the file-format validator
    ''' is turned off. For other providers the validator is enabled only for document fragments.
    ''' </summary>
    Private Sub ConfigureIsLink(isLink As Boolean)
        If isLink Then
            trNewBinary.Visible = False
            trLink.Visible = True

            Me.valFileFormat.Enabled = False
        Else
            trNewBinary.Visible = True
            trLink.Visible = False

            Me.valFileFormat.Enabled = m_ContentType = Model.ContentType.DocumentFragment
        End If
    End Sub

    Protected Sub btnVersions_Click(sender As Object, e As EventArgs) Handles btnVersions.Click
        Response.Redirect("ContentVersions.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    ''' <summary>
    ''' Returns to the library in the loaded item's folder, else in the folder from the request,
    ''' else at Guid.Empty.
    ''' </summary>
    Private Sub GoBack()
        If m_Content IsNot Nothing Then
            Response.Redirect("ContentLibrary.aspx?folderguid=" + HttpUtility.UrlEncode(m_Content.FolderGuid.ToString))
        ElseIf Request("folder") <> "" Then
            Response.Redirect("ContentLibrary.aspx?folderguid=" + HttpUtility.UrlEncode(Request("folder")))
        Else
            Response.Redirect("ContentLibrary.aspx?folderguid=" + HttpUtility.UrlEncode(Guid.Empty.ToString()))
        End If
    End Sub

    ''' <summary>
    ''' Marks the text as edited for the save handler, since unchanged text is not rewritten to the
    ''' provider.
    ''' </summary>
    Private Sub txtText_TextChanged(sender As Object, e As EventArgs) Handles txtText.TextChanged
        hidTextChanged.Value = "1"
    End Sub
End Class
