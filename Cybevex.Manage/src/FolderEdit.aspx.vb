Imports Cybevex.Model
Imports Cybevex.Controller
Imports System.Web
Imports Talrarix.MvcControllers

Partial Public Class FolderEdit
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        DirectCast(Master, ManageMaster).ConfirmAccess(Permissions.Publish)
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.FolderEdit, String.Empty)
        msg.Visible = False
        ' Builds the validator text by placing the localized Name label into the RequiredField
        ' format string.
        valName.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Name)
        txtName.Focus()
        Me.Form.DefaultButton = Me.btnSave.UniqueID

        ' Initial binding runs only on the first GET; on postbacks the controls keep their posted
        ' state and the button handlers do the work.
        If Not Me.Page.IsPostBack Then
            ' Saved=1 is added by the redirect at the end of btnSave_Click, so a successful save
            ' shows the saved message after the reload.
            If Request.QueryString("Saved") = "1" Then
                DisplayMessage(Resources.Strings.MsgSaved, False)
            End If

            ' With no ID the page is creating a new folder, so there is nothing to delete.
            If Request.QueryString("ID") = "" Then
                btnDelete.Visible = False
            End If

            If Request.QueryString("ID") <> "" Then
                BindFolder()
            Else
                ' A new folder has no stored folder groups, so the checklist is filled through
                ' LoadGroups(True) instead of LoadFolderGroups.
                chkSecurityGroups.LoadGroups(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the folder named by the ID query value, calls AccessDenied when it belongs to a
    ''' business unit other than the user's, and marks the folder's stored groups in the checklist.
    ''' New Guid throws if ID is not in GUID form.
    ''' </summary>
    Private Sub BindFolder()
        Dim content As Folder = FolderController.GetFolder(New Guid(Request.QueryString("ID")))

        txtName.Text = content.Name
        If content.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            DirectCast(Master, ManageMaster).AccessDenied()
        End If

        chkSecurityGroups.LoadFolderGroups(FolderGroupController.GetFolderGroups(New Guid(Request.QueryString("ID"))))
    End Sub

    ''' <summary>
    ''' Saves the folder, then brings its group links in line with the checklist: stored links whose
    ''' group is unticked are deleted, and newly ticked groups are linked only when a project
    ''' license is available. It redirects with Saved=1 unless a license warning must be shown on
    ''' this page.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim blnFound, blnWarningFound As Boolean
        Dim content As New Folder, addFolderGroups As New FolderGroupCollection, selectedGroups As GroupCollection
        Dim BusinessUnit As Guid = UserSettings.BusinessUnit

        ' Both the validators and the duplicate-name check stop the save; IsDuplicateFolder shows
        ' its own message first.
        If Me.Page.IsValid = False OrElse IsDuplicateFolder() Then
            Exit Sub
        End If

        ' A new folder gets a fresh GUID and the user's business unit. An existing folder is
        ' reloaded and must belong to the user's unit before anything is written.
        If Request.QueryString("ID") = "" Then
            content.FolderGuid = Guid.NewGuid
            content.BusinessUnitGuid = BusinessUnit
        Else
            content = FolderController.GetFolder(New Guid(Request.QueryString("ID")))
            If content.BusinessUnitGuid <> BusinessUnit Then
                DirectCast(Master, ManageMaster).AccessDenied()
                Exit Sub
            End If
        End If

        ' The folder is written only when the trimmed name differs from the stored one. For a new
        ' folder the old name is unset, so the first save always writes it; an edit that keeps the
        ' name writes nothing.
        Dim oldName As String = content.Name
        content.Name = txtName.Text.Trim
        If Not String.Equals(oldName, content.Name) Then FolderController.Update(content)

        ' Adds the old name only on a real rename: renaming "A" to "B" appends " | Old Folder
        ' Name: A", while a new folder or an unchanged name appends nothing.
        Dim changedNameMessage = If(String.IsNullOrEmpty(oldName) OrElse String.Equals(oldName, content.Name), "", $" | Old Folder Name: {oldName}")

        AuditLogger.LogEvent(If(Request.QueryString("ID") = "", "Create Folder", "Edit Folder"), $"Folder Guid: {content.FolderGuid.ToString} | Folder Name: {content.Name}{changedNameMessage}")

        'add all groups / group rights the user selected to add
        selectedGroups = chkSecurityGroups.GetSelectedGroups()

        ' Get existing groups for editing.
        If Request.QueryString("ID") <> "" Then addFolderGroups = FolderGroupController.GetFolderGroups(New Guid(Request.QueryString("ID")))

        'delete groups which have been removed
        For Each existingGroup As FolderGroup In addFolderGroups
            ' Looks for a ticked group with the same GroupGuid as this stored link. blnFound is
            ' reset after each outer pass, so every link starts out unmatched.
            For Each selectedGroup As Group In selectedGroups
                If existingGroup.GroupGuid = selectedGroup.GroupGuid Then
                    blnFound = True
                    Exit For
                End If
            Next

            ' Deletes a stored link whose group is no longer ticked. For a new folder
            ' addFolderGroups is empty, so this loop does nothing.
            If Not blnFound Then
                FolderGroupController.Delete(existingGroup.FolderGuid, existingGroup.GroupGuid)
            End If
            blnFound = False
        Next

        ' Both strings start empty and are passed to every IsProjectLicenseAvailable call below;
        ' whatever is non-empty afterwards is shown as a warning.
        Dim anonymousMessage = ""
        Dim internalMessage = ""
        'add groups which have been added
        For Each selectedGroup As Group In selectedGroups
            ' Runs the same match in the other direction: a ticked group with no stored link is a
            ' new link.
            For Each existingGroup As FolderGroup In addFolderGroups
                If existingGroup.GroupGuid = selectedGroup.GroupGuid Then
                    blnFound = True
                    Exit For
                End If
            Next

            ' AndAlso means the license check runs only for unmatched groups. A group is linked
            ' only when that check returns true; otherwise it is skipped and the warning strings
            ' report it.
            If Not blnFound AndAlso FolderController.IsProjectLicenseAvailable(BusinessUnit, selectedGroup, content.FolderGuid, anonymousMessage, internalMessage) Then
                FolderGroupController.Update(New FolderGroup() With {
                                             .GroupGuid = selectedGroup.GroupGuid,
                                             .FolderGuid = content.FolderGuid})
            End If
            blnFound = False
        Next

        If Not String.IsNullOrEmpty(anonymousMessage) Then
            ' Drops the last two characters of the accumulated text before formatting it into the
            ' warning.
            anonymousMessage = anonymousMessage.Substring(0, Len(anonymousMessage) - 2)
            DisplayMessage(String.Format(Resources.Strings.MsgAnonymousProjectLicensesExceedsLimitBasedOnGroup, anonymousMessage), True)
            blnWarningFound = True
        End If

        If Not String.IsNullOrEmpty(internalMessage) Then
            internalMessage = internalMessage.Substring(0, Len(internalMessage) - 2)
            DisplayMessage(String.Format(Resources.Strings.MsgInternalProjectLicensesExceedsLimitBasedOnGroup, internalMessage), True)
            blnWarningFound = True
        End If

        ' Any warning keeps the user on this page so it can be read. Otherwise the redirect
        ' reloads the page by ID with the saved message, which is how a new folder's URL gains its
        ' ID.
        If Not blnWarningFound Then
            Response.Redirect("FolderEdit.aspx?Saved=1&ID=" & HttpUtility.UrlEncode(content.FolderGuid.ToString))
        End If
    End Sub

    Protected Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        ' Returns to the folder list with this folder selected. For an unsaved new folder the ID
        ' is empty.
        Response.Redirect("Folders.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    ''' <summary>
    ''' Display a message to the user
    ''' </summary>
    ''' <param name="message">Message to display</param>
    ''' <param name="warning">If true the message is displayed as a warning message.</param>
    Private Sub DisplayMessage(ByVal message As String, ByVal warning As Boolean)
        ' The class attribute switches between warning and normal styling, and InnerText sets the
        ' message as plain text rather than markup.
        msg.Visible = True
        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    Protected Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        ' Reloads the folder and checks its business unit before deleting, as BindFolder does. The
        ' audit entry records the name currently in the text box.
        Dim content As Folder = FolderController.GetFolder(New Guid(Request.QueryString("ID")))
        If content.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            DirectCast(Master, ManageMaster).AccessDenied()
            Exit Sub
        End If
        FolderController.Delete(New Guid(Request.QueryString("ID")))
        AuditLogger.LogEvent("Delete Folder", $"Folder Guid: {Request.QueryString("ID")} | Folder Name: {txtName.Text.Trim}")
        Response.Redirect("Folders.aspx")
    End Sub

    ''' <summary>
    ''' Passes Guid.Empty as the folder id when creating and the current id when editing, together
    ''' with the user's business unit and the trimmed name.
    ''' </summary>
    Private Function IsDuplicateFolder() As Boolean
        Dim id As Guid

        If String.IsNullOrEmpty(Request.QueryString("ID")) Then
            id = Guid.Empty
        Else
            id = New Guid(Request.QueryString("ID"))
        End If

        ' Check for duplicate entries.
        If FolderController.IsDuplicate(UserSettings.BusinessUnit, id, txtName.Text.Trim) Then
            ' The message shows the name as typed, without trimming, although the check used the
            ' trimmed name.
            DisplayMessage(String.Format(Resources.Strings.MsgDuplicate, Resources.Strings.Folder, txtName.Text), True)
            Return True
        End If

        Return False
    End Function
End Class
