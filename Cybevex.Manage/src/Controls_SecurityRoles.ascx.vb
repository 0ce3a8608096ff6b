Imports System.Web.UI.WebControls
Imports Cybevex.Model
Imports Cybevex.Controller
Imports Talrarix.MvcControllers

''' <summary>
''' Security Control segment.  Shared across all platforms.
''' </summary>
''' <remarks>
''' <p>Name: Controls_SecurityRoles.ascx.vb</p>
''' <p>Version: 9.6</p>
''' <p>Date: 13.05.16</p>
'''</remarks>
Partial Public Class Controls_SecurityRoles
    Inherits System.Web.UI.UserControl

    Private m_Loaded As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Loads the list of available roles.
    ''' </summary>
    Public Sub LoadRoles()
        ' Binds once per control instance; later calls only change selection on the existing
        ' items.
        If Not m_Loaded Then
            chkRoles.DataSource = RoleController.GetRoles(UserSettings.BusinessUnit)
            chkRoles.DataBind()

            m_Loaded = True
        End If
    End Sub

    ''' <summary>
    ''' Loads the UserRoles and applies the selected status.
    ''' </summary>
    Public Sub LoadUserRoles(usrRoles As DataObjects.UserRoles)
        LoadRoles()

        For Each itm As ListItem In chkRoles.Items
            For Each master As DataObjects.UserRole In usrRoles
                ' Selection is only ever set, never cleared, so loading a second set adds to items
                ' already checked.
                If itm.Value = master.RoleGuid.ToString Then
                    itm.Selected = True
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Loads all roles and applies the selected status.
    ''' </summary>
    Public Sub LoadRolesSelection(roles As DataObjects.Roles)
        LoadRoles()

        For Each itm As ListItem In chkRoles.Items
            For Each master As DataObjects.Role In roles
                If itm.Value = master.RoleGuid.ToString Then
                    itm.Selected = True
                    ' Inherited roles stay checked but are disabled with a tooltip, and
                    ' GetSelectedRoles leaves them out.
                    If master.IsInherited Then
                        itm.Enabled = False
                        itm.Attributes.Add("title", Resources.Strings.InheritedPermission)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Loads all roles and applies the selected status.
    ''' </summary>
    Public Sub LoadRolesSelection(roles As RoleCollection)
        LoadRoles()

        For Each itm As ListItem In chkRoles.Items
            For Each master In roles
                If itm.Value = master.RoleGuid.ToString Then
                    itm.Selected = True
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Gets the list of selected roles.
    ''' </summary>
    Public Function GetSelectedRoles() As RoleCollection
        Dim roles As New RoleCollection

        For Each itm As ListItem In chkRoles.Items
            ' Disabled items are skipped, so inherited roles are not returned even though they
            ' show as checked.
            If itm.Selected AndAlso itm.Enabled Then
                Dim role As New Role
                role.RoleGuid = New Guid(itm.Value)
                ' Description comes from the item text shown in the list.
                role.Description = itm.Text
                roles.Add(role)
            End If
        Next

        Return roles
    End Function

End Class
