Imports System.Web.UI.WebControls
Imports Cybevex.Model
Imports Cybevex.Controller
Imports Talrarix.MvcControllers

''' <summary>
''' Security Control segment.  Shared across all platforms.
''' </summary>
''' <remarks>
''' <p>Name: Controls_SecurityPermissions.ascx.vb</p>
''' <p>Version: 9.6</p>
''' <p>Date: 13.05.16</p>
'''</remarks>
Partial Public Class Controls_SecurityPermissions
    Inherits System.Web.UI.UserControl

    Private m_Loaded As Boolean

    ''' <summary>
    ''' Loads the list of available permissions.
    ''' </summary>
    Public Sub LoadPermissions()
        ' The flag is an instance field, so it resets on each request; it only stops a second bind
        ' within one request.
        If Not m_Loaded Then
            Dim Permissions As PermissionCollection = PermissionController.GetPermissions(UserSettings.BusinessUnit)

            For Each perm In Permissions
                ' Names are translated before binding, so the item text, and the Name returned by
                ' GetSelectedPermissions, is the translated text.
                perm.Name = ApplicationSettings.TranslateResource(perm.Name)
            Next

            chkPermissions.DataSource = Permissions
            chkPermissions.DataBind()

            m_Loaded = True
        End If
    End Sub

    ''' <summary>
    ''' Loads all permissions, and applies the selected status.
    ''' </summary>
    Public Sub LoadRolePermissions(rolePer As RolePermissionCollection)
        LoadPermissions()

        For Each itm As ListItem In chkPermissions.Items
            For Each master In rolePer
                ' Items match on the Guid's default string form; the first match is enough.
                If itm.Value = master.PermissionGuid.ToString Then
                    itm.Selected = True
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Gets the list of selected permissions.
    ''' </summary>
    Public Function GetSelectedPermissions() As PermissionCollection
        Dim Permissions As New PermissionCollection

        For Each itm As ListItem In chkPermissions.Items
            If itm.Selected Then
                Dim Perm As New Permission
                ' Throws if an item value is not a Guid string.
                Perm.PermissionGuid = New Guid(itm.Value)
                Perm.Name = itm.Text
                Permissions.Add(Perm)
            End If
        Next

        Return Permissions
    End Function

End Class
