' Lets a console user create, edit or delete a group in their own business unit, with the page's
' mode set by whether the GroupGuid query value is present. On first load, an edit fills the form
' from the stored group. A new group only loads the role list and hides the delete and address
' controls. Binding, saving and deleting each reload the group and compare its business unit with
' the user's before acting. A successful save is audited and redirects back here with Saved=1, so
' the confirmation shows on the next GET.
Imports Talrarix.MvcControllers

Public Class GroupEdit
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Model.Permissions.Console)
        CType(Master, ManageMaster).SetPageContext(PageContexts.GroupEdit, "")

        ' The message is hidden on every request so that text from an earlier postback does not
        ' linger; DisplayMessage turns it back on.
        msg.Visible = False
        valName.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Name)

        If Not Page.IsPostBack Then
            If Request.QueryString("Saved") = "1" Then
                DisplayMessage(Resources.Strings.MsgSaved, False)
            End If

            If Request.QueryString("GroupGuid") = "" Then
                btnDelete.Visible = False
                divAddress.Visible = False
                btnAddress.Visible = False
            End If

            If Request.QueryString("GroupGuid") <> "" Then
                BindGroup()
            Else
                chkSecurityRoles.LoadRoles()
            End If
        End If
    End Sub

    Private Sub BindGroup()
        Dim Group As Model.Group = Controller.GroupController.GetGroup(New Guid(Request.QueryString("GroupGuid")))

        If Group.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
        End If

        txtName.Text = Group.Name
        chkExternalGroup.Checked = Group.IsExternalGroup
        chkSecurityRoles.LoadRolesSelection(Group.Roles)

    End Sub

    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        Dim Group As New Model.Group

        If Page.IsValid Then
            If Request.QueryString("GroupGuid") = "" Then
                Group.GroupGuid = Guid.NewGuid
                Group.BusinessUnitGuid = UserSettings.BusinessUnit
            Else
                Group = Controller.GroupController.GetGroup(New Guid(Request.QueryString("GroupGuid")))

                If Group.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                    CType(Master, ManageMaster).AccessDenied()
                    Exit Sub
                End If
            End If

            ' The group's own Guid is passed with the trimmed name, so the check can leave the
            ' group being saved out of the clash test.
            If Not Controller.GroupController.ConfirmUniqueName(txtName.Text.Trim(), Group.GroupGuid, UserSettings.BusinessUnit) Then
                DisplayMessage(String.Format(Resources.Strings.MsgNameInUse, txtName.Text), True)
                Exit Sub
            End If

            ' The old name is captured before it is overwritten; for a new group it is empty, so
            ' no suffix is added. Renaming "Sales" to "Sales Team" gives " | Old Group Name:
            ' Sales", while saving "Sales" unchanged gives "".
            Dim auditMessage As String = Group.Name
            Group.Name = txtName.Text.Trim()
            auditMessage = If(String.IsNullOrEmpty(auditMessage) OrElse String.Equals(auditMessage, Group.Name), "", " | Old Group Name: " & auditMessage)

            Group.IsExternalGroup = chkExternalGroup.Checked
            Group.Roles = chkSecurityRoles.GetSelectedRoles()

            ' Update runs before UpdateRoles, and the text UpdateRoles returns is appended to the
            ' audit message.
            Controller.GroupController.Update(Group)
            auditMessage = auditMessage & Controller.GroupController.UpdateRoles(Group)
            AuditLogger.LogEvent(If(Request.QueryString("GroupGuid") = "", "Create Group", "Edit Group"), "Group Guid: " & Group.GroupGuid.ToString & " | Group Name: " & Group.Name & auditMessage)

            ' Redirecting after the save means a browser refresh repeats a GET rather than the
            ' post, and the GroupGuid keeps a newly created group open for further edits.
            Response.Redirect("GroupEdit.aspx?Saved=1&GroupGuid=" & Web.HttpUtility.UrlEncode(Group.GroupGuid.ToString))
        End If
    End Sub

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click
        Response.Redirect("Groups.aspx")
    End Sub

    Private Sub DisplayMessage(ByVal message As String, ByVal warning As Boolean)
        msg.Visible = True
        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    Protected Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        Dim Group As Model.Group = Controller.GroupController.GetGroup(New Guid(Request.QueryString("GroupGuid")))

        If Group.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
            Exit Sub
        End If

        Controller.GroupController.Delete(New Guid(Request.QueryString("GroupGuid")))
        ' The logged name comes from the posted textbox rather than from the loaded group.
        AuditLogger.LogEvent("Delete Group", "Group Guid: " & Request.QueryString("GroupGuid") & " | Group Name: " & txtName.Text.Trim())

        Response.Redirect("Groups.aspx")
    End Sub

    Protected Sub btnAddress_Click(sender As Object, e As EventArgs) Handles btnAddress.Click
        Response.Redirect("GroupAddressEdit.aspx?GroupGuid=" & Web.HttpUtility.UrlEncode(Request.QueryString("GroupGuid")))
    End Sub
End Class
