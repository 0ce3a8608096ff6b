' Lets a manager create, rename, delete and set the security groups of a content folder. The
' folder is named by the ID query value, and an empty ID means a new folder. Page_Load checks the
' content library permission, picks the back page from the Source query value and, on the first
' load, fills the form through BindFolder or loads the group list for a new folder. btnSave_Click
' checks for a duplicate name, saves the folder, matches its group links to the ticked groups,
' logs an audit event and redirects here with Saved=1. Each path that loads an existing folder
' compares its business unit with the user's before using it.
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.Model
Imports System.Web
Imports System.Web.UI

Public Class ContentFolderEdit
    Inherits BasePage

    ''' <summary>
    ''' Set on every load, postbacks included, because btnBack_Click and btnDelete_Click read it
    ''' later in the same request.
    ''' </summary>
    Private m_BackURL As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.ContentLibrary)
        CType(Master, ManageMaster).SetPageContext(PageContexts.ContentFolderEdit, "")

        msg.Visible = False

        valName.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Name)

        txtName.Focus()

        ' Pressing Enter in the form submits through Save.
        Form.DefaultButton = btnSave.UniqueID

        If Request.QueryString("Source") = "Projects" Then
            m_BackURL = "Projects.aspx"
        Else
            m_BackURL = "ContentLibrary.aspx"
        End If

        ' Runs on the first request only, so a postback keeps the typed values instead of
        ' reloading them.
        If Me.Page.IsPostBack = False Then
            ' Saved=1 comes from the redirect at the end of btnSave_Click.
            If Request.QueryString("Saved") = "1" Then DisplayMessage(Resources.Strings.MsgSaved)

            If Request.QueryString("ID") = "" Then
                btnDelete.Visible = False
            End If

            If Request.QueryString("ID") <> "" Then
                BindFolder()
            Else
                chkSecurityGroups.LoadGroups(True)
            End If
        End If

    End Sub

    Private Sub BindFolder()
        Dim folder As ContentFolder = ContentFolderController.GetContentFolder(New Guid(Request.QueryString("ID")), UserSettings.UserGuid)

        ' A folder from another business unit is refused even though the lookup returned it.
        If folder.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
        End If

        txtName.Text = folder.Name

        chkSecurityGroups.LoadFolderGroups(FolderGroupController.GetContentFolderGroups(New Guid(Request.QueryString("ID"))))
    End Sub

    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim folder As New ContentFolder
        Dim group As Group
        Dim folderGroups As New FolderGroupCollection
        Dim removeGroup As FolderGroup
        Dim selectedGroups As GroupCollection
        Dim groupExists As Boolean
        Dim OldName As String
        Dim FolderName = txtName.Text.Trim()

        If Page.IsValid Then
            ' An empty ID passes Guid.Empty to the duplicate check, and otherwise the folder's own
            ' Guid is passed.
            Dim folderId = If(String.IsNullOrEmpty(Request.QueryString("ID")), Guid.Empty, New Guid(Request.QueryString("ID")))

            If ContentFolderController.IsDuplicate(UserSettings.BusinessUnit, UserSettings.UserGuid, folderId, FolderName) Then
                DisplayMessage(String.Format(Resources.Strings.MsgDuplicate, Resources.Strings.Folder, FolderName), True)
            Else
                If Request.QueryString("ID") = "" Then
                    folder.FolderGuid = Guid.NewGuid()
                    folder.BusinessUnitGuid = UserSettings.BusinessUnit
                    If Request.QueryString("ParentID") <> "" Then folder.ParentFolderGuid = New Guid(Request.QueryString("ParentID"))
                Else
                    folder = ContentFolderController.GetContentFolder(New Guid(Request.QueryString("ID")), UserSettings.UserGuid)
                    If folder.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                        CType(Master, ManageMaster).AccessDenied()
                        ' Stops here so that a folder from another business unit is neither
                        ' renamed nor regrouped.
                        Exit Sub
                    End If
                End If

                OldName = folder.Name
                folder.Name = FolderName

                ' For a new folder OldName is Nothing, so it differs from any entered name and the
                ' folder is written. An existing folder is written only when its name changed.
                If Not String.Equals(OldName, folder.Name) Then
                    ContentFolderController.Update(folder)
                End If

                ' This turns OldName into the audit suffix. Renaming "A" to "B" gives " | Old
                ' Content Folder Name: A", while a new or unchanged folder gives "".
                OldName = If(String.IsNullOrEmpty(OldName) OrElse String.Equals(OldName, folder.Name), "", " | Old Content Folder Name: " + OldName)

                selectedGroups = chkSecurityGroups.GetSelectedGroups

                ' A new folder keeps the empty collection, so nothing is removed and every ticked
                ' group is added.
                If Request.QueryString("ID") <> "" Then folderGroups = FolderGroupController.GetContentFolderGroups(New Guid(Request.QueryString("ID")))

                ' Removes the links whose group is no longer ticked. groupExists is reset after
                ' each pass because the inner loop only ever sets it to True.
                For Each removeGroup In folderGroups
                    For Each group In selectedGroups
                        If removeGroup.GroupGuid = group.GroupGuid Then
                            groupExists = True
                            Exit For
                        End If
                    Next
                    If Not groupExists Then FolderGroupController.ContentDelete(removeGroup.FolderGuid, removeGroup.GroupGuid)
                    groupExists = False
                Next

                ' Adds a link for each ticked group that is not yet linked, comparing against the
                ' list read before the removals above.
                For Each group In selectedGroups
                    For Each existingGroup In folderGroups
                        If existingGroup.GroupGuid = group.GroupGuid Then
                            groupExists = True
                            Exit For
                        End If
                    Next
                    If Not groupExists Then FolderGroupController.ContentUpdate(New FolderGroup With {.GroupGuid = group.GroupGuid, .FolderGuid = folder.FolderGuid})
                    groupExists = False
                Next

                AuditLogger.LogEvent(If(Request.QueryString("ID") = "", "Create Content Folder", "Edit Content Folder"), "Content Folder Guid: " + folder.FolderGuid.ToString + " | Content Folder Name: " + folder.Name + OldName)

                ' Redirecting after the save stops a browser refresh from posting again, and the
                ' ID reopens a new folder in edit mode.
                Response.Redirect("ContentFolderEdit.aspx?Saved=1&ID=" + HttpUtility.UrlEncode(folder.FolderGuid.ToString) + "&Source=" + HttpUtility.UrlEncode(Request.QueryString("Source")))
            End If
        End If
    End Sub

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect(m_BackURL + "?FolderGuid=" + HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Private Sub DisplayMessage(ByVal message As String, Optional warning As Boolean = False)
        msg.Visible = True
        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    Protected Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        Dim folder As ContentFolder = ContentFolderController.GetContentFolder(New Guid(Request.QueryString("ID")), UserSettings.UserGuid)

        If folder.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
            Exit Sub
        End If

        ContentFolderController.Delete(New Guid(Request.QueryString("ID")))

        ' The logged name comes from the text box, not from the stored folder.
        AuditLogger.LogEvent("Delete Content Folder", "Content Folder Guid: " + Request.QueryString("ID") + " | Content Folder Name: " + txtName.Text.Trim)

        ' The folder Guid is left out because the folder has just been deleted.
        Response.Redirect(m_BackURL)
    End Sub

End Class
