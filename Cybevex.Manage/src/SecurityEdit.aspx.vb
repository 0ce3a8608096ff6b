' Creates, edits and deletes one role and its permission set, limited to the current user's
' business unit. The query string ID chooses the mode: empty means a new role, otherwise an
' existing role is loaded and checked against the business unit. Saving checks that the name is
' unique, stores a changed name, and diffs the stored permissions against the checked ones,
' deleting or adding only the differences. It then writes one audit entry and redirects back with
' Saved=1, so the next GET shows the confirmation.
Imports System.Web
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Microsoft.Security.Application

Public Class SecurityEdit
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Cybevex.Model.Permissions.Security)
        CType(Master, ManageMaster).SetPageContext(PageContexts.SecurityPageEdit, "")

        ' Hidden on every request; only DisplayMessage makes it visible again.
        msg.Visible = False
        valName.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Name)

        Page.SetFocus(txtName)

        If Not Page.IsPostBack Then
            If Request.QueryString("Saved") = "1" Then DisplayMessage(Resources.Strings.MsgSaved, False)
            ' A new role has nothing to delete yet.
            If Request.QueryString("ID") = "" Then btnDelete.Visible = False

            If Request.QueryString("ID") <> "" Then
                BindRole()
            Else
                chkSecurityPermissions.LoadPermissions()
            End If
        End If
    End Sub

    Private Sub BindRole()

        Dim role As Cybevex.Model.Role = RoleController.GetRole(New Guid(Request.QueryString("ID")))
        ' A role from another business unit goes to the master's access-denied handling.
        If role.BusinessUnitGuid <> Talrarix.MvcControllers.UserSettings.BusinessUnit Then CType(Master, ManageMaster).AccessDenied()

        txtName.Text = role.Description

        chkSecurityPermissions.LoadRolePermissions(RolePermissionController.GetRolePermissionList(role.RoleGuid))

    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim RoleExists As Boolean
        Dim oldAuditString As String = ""
        Dim addedAuditString As String = ""
        Dim removedAuditString As String = ""

        If Page.IsValid Then
            Dim role As Cybevex.Model.Role
            ' An empty ID builds a new role with a fresh Guid, owned by the current business unit.
            If Request.QueryString("ID") = "" Then
                role = New Cybevex.Model.Role
                role.RoleGuid = Guid.NewGuid()
                role.BusinessUnitGuid = UserSettings.BusinessUnit
            Else
                role = RoleController.GetRole(New Guid(Request.QueryString("ID")))
                If role.BusinessUnitGuid <> UserSettings.BusinessUnit Then
                    CType(Master, ManageMaster).AccessDenied()
                    Return
                End If
            End If

            ' Uniqueness is checked within the business unit. The role's own Guid is passed, so
            ' keeping an unchanged name is not reported as in use.
            If Not RoleController.ConfirmUniqueName(txtName.Text.Trim(), role.RoleGuid, UserSettings.BusinessUnit) Then
                DisplayMessage(String.Format(Resources.Strings.MsgNameInUse, txtName.Text), True)
                Return
            End If

            oldAuditString = role.Description
            role.Description = txtName.Text.Trim()
            ' Update is called only when the trimmed name differs from the stored description.
            If Not String.Equals(oldAuditString, role.Description) Then
                RoleController.Update(role)
            End If

            ' The old name appears in the audit only if it was non-empty and changed. For example,
            ' "Admin" renamed to "Admins" gives " | Old Role Name: Admin", while an unchanged name
            ' gives "".
            oldAuditString = If(String.IsNullOrEmpty(oldAuditString) OrElse String.Equals(oldAuditString, role.Description), "", " | Old Role Name: " & oldAuditString)

            Dim currentRolePers As Cybevex.Model.PermissionCollection = PermissionController.GetRolePermissions(role.RoleGuid)
            Dim selectedRolePers As Cybevex.Model.PermissionCollection = chkSecurityPermissions.GetSelectedPermissions()
            ' One RolePermission object is reused for every call. Only PermissionGuid changes
            ' between deletes and adds.
            Dim rp As New Cybevex.Model.RolePermission
            rp.RoleGuid = role.RoleGuid

            'Find current Permissions that are no longer selected (Delete)
            For Each per As Cybevex.Model.Permission In currentRolePers
                For Each selPer As Cybevex.Model.Permission In selectedRolePers
                    If per.PermissionGuid = selPer.PermissionGuid Then
                        RoleExists = True
                        Exit For
                    End If
                Next
                If RoleExists = False Then
                    rp.PermissionGuid = per.PermissionGuid
                    RolePermissionController.Delete(rp)

                    If String.IsNullOrEmpty(removedAuditString) Then
                        removedAuditString = " | Removed Permission(s): "
                    Else
                        removedAuditString &= ", "
                    End If
                    removedAuditString &= $"{per.PermissionGuid.ToString()}({per.Name})"
                End If
                ' RoleExists is shared by both loops and must be reset after each outer item, or
                ' one match would hide every later missing permission.
                RoleExists = False
            Next

            'Find selected Permissions that don't exist in current Permissions (Add)
            For Each selPer As Cybevex.Model.Permission In selectedRolePers
                For Each per As Cybevex.Model.Permission In currentRolePers
                    If per.PermissionGuid = selPer.PermissionGuid Then
                        RoleExists = True
                        Exit For
                    End If
                Next
                If RoleExists = False Then
                    rp.PermissionGuid = selPer.PermissionGuid
                    ' Update is what adds a role/permission pair that was not stored before.
                    RolePermissionController.Update(rp)

                    If String.IsNullOrEmpty(addedAuditString) Then
                        addedAuditString = " | Added Permission(s): "
                    Else
                        addedAuditString &= ", "
                    End If
                    addedAuditString &= $"{selPer.PermissionGuid.ToString()}({selPer.Name})"
                End If
                RoleExists = False
            Next
            ' The action is chosen the same way as the create/edit branch above, by whether an ID
            ' was supplied.
            Dim auditAction As String = If(Request.QueryString("ID") = "", "Create Role", "Edit Role")
            AuditLogger.LogEvent(auditAction, "Role Guid: " & role.RoleGuid.ToString() & " | Role Name: " & role.Description & oldAuditString & addedAuditString & removedAuditString)

            ' The redirect carries the role's Guid, so a newly created role reopens in edit mode
            ' and Page_Load shows the saved message.
            Response.Redirect("SecurityEdit.aspx?Saved=1&ID=" & HttpUtility.UrlEncode(role.RoleGuid.ToString()))
        End If
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("Security.aspx")
    End Sub

    ''' <summary>
    ''' warning=True applies the warning style, otherwise the normal message style.
    ''' </summary>
    Private Sub DisplayMessage(ByVal message As String, ByVal warning As Boolean)
        msg.Visible = True
        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim role As Cybevex.Model.Role = RoleController.GetRole(New Guid(Request.QueryString("ID")))
        ' Access is refused only when the role is found and belongs to another business unit.
        If role IsNot Nothing AndAlso role.BusinessUnitGuid <> UserSettings.BusinessUnit Then
            CType(Master, ManageMaster).AccessDenied()
            Return
        End If
        Cybevex.Controller.RoleController.Delete(New Guid(Request.QueryString("ID")))
        ' The logged name comes from the text box, not from the stored role.
        AuditLogger.LogEvent("Delete Role", "Role Guid: " & Request.QueryString("ID") & " | Role Name: " & txtName.Text.Trim())
        Response.Redirect("Security.aspx")
    End Sub
End Class
