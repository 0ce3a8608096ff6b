Imports Cybevex.Model
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class UserSecurity
    Inherits BasePage

    ''' <summary>
    ''' Loaded on every request from the ID query value.
    ''' </summary>
    Private m_SelectedUser As New DataObjects.User("", "")

    ''' <summary>
    ''' Holds the groups the user currently belongs to. BindGroups sets it, and it is read while the
    ''' groups repeater binds.
    ''' </summary>
    Private m_CurrentGroups As DataObjects.UserGroups
    ''' <summary>
    ''' Cached the first time FormatDefault runs in a request, so the loop over current groups runs
    ''' once rather than once per row.
    ''' </summary>
    Private m_DefaultGroup As DataObjects.UserGroup

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.User)
        CType(Master, ManageMaster).SetPageContext(PageContexts.UserSecurity, "")
        ' Hidden on each request, so a message shows only when DisplayMessage is called during
        ' that request.
        msg.Visible = False

        m_SelectedUser.Load(CInt(Request.QueryString("ID")), DataObjects.DataMemberBase.IDTypeEnum.typeUserID)
        ' Binding only on the first request keeps postbacks from resetting the checkboxes, so
        ' btnSave_Click reads the choices the user made.
        If Not Page.IsPostBack Then
            ' Saved=1 is set by the redirect at the end of a successful save.
            If Request.QueryString("Saved") = "1" Then
                DisplayMessage(Resources.Strings.MsgSaved, False)
            End If

            BindUser()
        End If
    End Sub

    Private Sub BindUser()
        Dim user As New DataObjects.User("", "")
        Dim id As Integer = CInt(Request.QueryString("ID"))
        user.Load(id, DataObjects.DataMemberBase.IDTypeEnum.typeUserID)
        ' The user's groups are loaded by user ID with an empty GUID. BindGroups must store them
        ' before the repeater binds.
        user.UserGroups.Load(Guid.Empty, DataObjects.DataMemberBase.IDTypeEnum.typeUserID, id)
        BindGroups(user.UserGroups)
        chkSecurityRoles.LoadRolesSelection(user.Roles())
    End Sub

    Private Sub BindGroups(currentGroups As DataObjects.UserGroups)
        Dim grps As New DataObjects.UserGroups("", "")
        ' Stored before DataBind because rpGroups_ItemDataBound compares every row against these
        ' groups.
        m_CurrentGroups = currentGroups
        ' The repeater lists all groups of the signed-in user's business unit, not just the groups
        ' this user belongs to.
        grps.Load(UserSettings.BusinessUnit, DataObjects.DataMemberBase.IDTypeEnum.typeNone, 0)
        rpGroups.DataSource = grps
        rpGroups.DataBind()
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As System.EventArgs) Handles btnBack.Click
        ' Query values are URL-encoded when passed back to the edit page.
        Response.Redirect("UserEdit.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("ID")) & "&UserGuid=" & HttpUtility.UrlEncode(Request.QueryString("UserGuid")))
    End Sub

    Private Sub DisplayMessage(message As String, warning As Boolean)
        msg.Visible = True
        If warning Then
            ' The CSS class switches between warning and normal styling. InnerText HTML-encodes
            ' the message text.
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    Public Function FormatDefault(value As DataObjects.UserGroup) As String

        If m_DefaultGroup Is Nothing Then
            For Each grp As DataObjects.UserGroup In m_CurrentGroups
                If grp.IsDefault Then
                    m_DefaultGroup = grp
                    Exit For
                End If
            Next
        End If

        ' A row gets the default label only when its ID matches the user's default group.
        ' Otherwise the method returns a non-breaking space.
        If m_DefaultGroup IsNot Nothing AndAlso m_DefaultGroup.ID = value.ID Then
            Return Resources.Strings.DefaultText
        Else
            Return "&nbsp;"
        End If
    End Function

    Protected Sub rpGroups_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rpGroups.ItemDataBound
        ' Header, footer and separator rows carry no data item, so only item rows are checked.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim ug As DataObjects.UserGroup = CType(e.Item.DataItem, DataObjects.UserGroup)
            For Each grp As DataObjects.UserGroup In m_CurrentGroups
                ' A row's checkbox is ticked when its group ID is among the user's current groups.
                If ug.ID = grp.ID Then
                    CType(e.Item.FindControl("chkGroup"), CheckBox).Checked = True
                    Exit For
                End If
            Next
        End If
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As System.EventArgs) Handles btnSave.Click
        Dim usr As New DataObjects.User("", "")
        Dim all As New DataObjects.UserGroups("", "")
        Dim isDupe As Boolean
        Dim businessUnit As Guid = UserSettings.BusinessUnit
        Dim actionTextLicenses As String = ""
        Dim actionText As String = ""

        ' The user and their groups are reloaded from the store rather than taken from page state,
        ' so the comparison uses current membership.
        usr.Load(CInt(Request.QueryString("ID")), DataObjects.DataMemberBase.IDTypeEnum.typeUserID)
        usr.UserGroups.Load(Guid.Empty, DataObjects.DataMemberBase.IDTypeEnum.typeUserID, CInt(Request.QueryString("ID")))
        all.Load(businessUnit, DataObjects.DataMemberBase.IDTypeEnum.typeNone, 0)

        Dim groups As New List(Of DataObjects.UserGroup)
        For Each ri As RepeaterItem In rpGroups.Items
            If ri.ItemType = ListItemType.Item Or ri.ItemType = ListItemType.AlternatingItem Then
                If CType(ri.FindControl("chkGroup"), CheckBox).Checked Then
                    ' Each checkbox's Value attribute is the key for its group in the full
                    ' business-unit list.
                    Dim ug As DataObjects.UserGroup = all(CType(ri.FindControl("chkGroup"), CheckBox).Attributes("Value"))
                    groups.Add(ug)
                End If
            End If
        Next

        ' Remove any groups the user is no longer part of
        For Each existingGrp As DataObjects.UserGroup In usr.UserGroups
            For Each selectedGrp As DataObjects.UserGroup In groups
                If existingGrp.ID = selectedGrp.ID Then
                    isDupe = True
                    Exit For
                End If
            Next

            ' An existing group that is absent from the selection is unsubscribed and recorded as
            ' "guid(name)" in the removal text.
            If Not isDupe Then
                usr.UnsubscribeUserGroup(existingGrp.ID)

                If String.IsNullOrEmpty(actionTextLicenses) Then
                    actionTextLicenses = " | Removed Group(s): "
                Else
                    actionTextLicenses &= ", "
                End If
                actionTextLicenses &= existingGrp.GroupGuid.ToString() & "(" & existingGrp.Name & ")"
            End If
            ' isDupe is reset after each existing group, so one match never carries over to the
            ' next.
            isDupe = False
        Next

        ' These strings are written only by the licence checks below. If any of them is non-empty
        ' after the loop, a group was refused for lack of licences.
        Dim msgProjectAnonIdx As String = ""
        Dim msgProjectInternalIdx As String = ""
        Dim msgMobileIdx As String = ""

        ' Add any new groups the user in is a part of
        For Each selectedGrp As DataObjects.UserGroup In groups
            For Each existingGrp As DataObjects.UserGroup In usr.UserGroups
                If selectedGrp.ID = existingGrp.ID Then
                    isDupe = True
                    Exit For
                End If
            Next
            If Not isDupe Then
                ' A new group is subscribed only if both the project and mobile licence checks
                ' pass. A refused group is skipped here and reported after all changes are made.
                If DataObjects.User.IsProjectLicenseAvailable(businessUnit, usr.UserGuid, selectedGrp, msgProjectAnonIdx, msgProjectInternalIdx) Then
                    If DataObjects.User.IsMobileUserLicenseAvailable(businessUnit, selectedGrp, msgMobileIdx) Then
                        usr.SubscribeUserGroup(selectedGrp.ID, False)

                        If String.IsNullOrEmpty(actionText) Then
                            actionText = " | Added Group(s): "
                        Else
                            actionText &= ", "
                        End If

                        actionText &= selectedGrp.GroupGuid.ToString() & "(" & selectedGrp.Name & ")"
                    End If
                End If
            End If
            isDupe = False
        Next


        ' Prepending builds the audit text in reverse order of the steps. It ends up as added
        ' roles, removed roles, added groups, then removed groups.
        actionTextLicenses = actionText & actionTextLicenses

        actionText = ""

        ' The selected roles come from the roles selector and are compared by RoleGuid, not by ID.
        Dim rc As RoleCollection = chkSecurityRoles.GetSelectedRoles()

        ' Remove any roles the user is no longer part of
        For Each existingRole As DataObjects.Role In usr.Roles()
            For Each selectedRole As Role In rc
                If existingRole.RoleGuid = selectedRole.RoleGuid Then
                    isDupe = True
                    Exit For
                End If
            Next

            If Not isDupe Then
                Dim ur As New DataObjects.UserRole("", "")
                ur.RoleGuid = existingRole.RoleGuid
                ur.UserGuid = usr.UserGuid
                ' A role that is no longer selected is removed by deleting the user-role link
                ' built from the two GUIDs.
                ur.Delete()

                If String.IsNullOrEmpty(actionText) Then
                    actionText = " | Removed Role(s): "
                Else
                    actionText &= ", "
                End If

                actionText &= existingRole.RoleGuid.ToString() & "(" & existingRole.Description & ")"
            End If
            isDupe = False
        Next

        actionTextLicenses = actionText & actionTextLicenses
        actionText = ""

        ' Add any new roles the user in is a part of
        For Each selectedRole As Role In rc
            For Each existingRole As DataObjects.Role In usr.Roles()
                If selectedRole.RoleGuid = existingRole.RoleGuid Then
                    isDupe = True
                    Exit For
                End If
            Next
            If Not isDupe Then
                Dim ur As New DataObjects.UserRole("", "")

                ur.RoleGuid = selectedRole.RoleGuid
                ur.UserGuid = usr.UserGuid
                ' Update writes the new user-role link for a role that was just selected.
                ur.Update()

                If String.IsNullOrEmpty(actionText) Then
                    actionText = " | Added Role(s): "
                Else
                    actionText &= ", "
                End If

                actionText &= selectedRole.RoleGuid.ToString() & "(" & selectedRole.Description & ")"
            End If
            isDupe = False
        Next

        actionTextLicenses = actionText & actionTextLicenses

        Dim error_exist As Boolean

        If Not String.IsNullOrEmpty(msgProjectAnonIdx) Then
            ' The last two characters are dropped before the list is put into the message.
            msgProjectAnonIdx = msgProjectAnonIdx.Substring(0, msgProjectAnonIdx.Length - 2)
            DisplayMessage(String.Format(Resources.Strings.MsgAnonymousProjectLicensesExceedsLimitBasedOnGroup, msgProjectAnonIdx), True)
            error_exist = True
        End If


        If Not String.IsNullOrEmpty(msgProjectInternalIdx) Then
            msgProjectInternalIdx = msgProjectInternalIdx.Substring(0, msgProjectInternalIdx.Length - 2)
            DisplayMessage(String.Format(Resources.Strings.MsgInternalProjectLicensesExceedsLimitBasedOnGroup, msgProjectInternalIdx), True)
            error_exist = True
        End If

        If Not String.IsNullOrEmpty(msgMobileIdx) Then
            msgMobileIdx = msgMobileIdx.Substring(0, msgMobileIdx.Length - 2)
            DisplayMessage(String.Format(Resources.Strings.MsgMobileLicensesExceedsLimit, msgMobileIdx), True)
            error_exist = True
        End If

        ' The audit entry and redirect happen only when no licence warning was raised. Otherwise
        ' the page re-renders with the warning, and the group and role changes made above stay
        ' written.
        If Not error_exist Then
            ' An audit entry is written only when some group or role actually changed.
            If Not String.IsNullOrEmpty(actionTextLicenses) Then
                AuditLogger.LogEvent("Edit User Roles and Groups", "User Guid: " & usr.UserGuid.ToString() & " | User Name: " & usr.Username & actionTextLicenses)
            End If
            ' Redirecting with Saved=1 reloads the page by GET, so it rebinds from stored data and
            ' shows the saved message.
            Response.Redirect("UserSecurity.aspx?Saved=1&ID=" & HttpUtility.UrlEncode(Request.QueryString("ID")) & "&UserGuid=" & HttpUtility.UrlEncode(Request.QueryString("UserGuid")))
        End If
    End Sub

    Public Function DisplayName(grp As DataObjects.UserGroup) As String
        Dim name As String = grp.Name
        ' Only system group names are localised; user-defined names stay as entered.
        If grp.IsSystemGroup Then
            name = General.LocaliseGroupName(name)
        End If

        ' The default label is appended when this group is the user's default among their current
        ' groups, for example "Sales" followed by the default text in brackets.
        For Each g As DataObjects.UserGroup In m_CurrentGroups
            If g.GroupGuid = grp.GroupGuid AndAlso g.IsDefault Then
                name = name & " (" & Resources.Strings.DefaultText & ")"
                Exit For
            End If
        Next

        ' The final name is HTML-encoded, so markup characters in group names render as text.
        Return Microsoft.Security.Application.Encoder.HtmlEncode(name)
    End Function
End Class
