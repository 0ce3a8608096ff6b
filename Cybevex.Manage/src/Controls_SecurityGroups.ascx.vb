Imports System.Web.UI.WebControls
Imports Cybevex.Model
Imports Cybevex.Controller
Imports Talrarix.MvcControllers

''' <summary>
''' Security Control segment.  Shared across all platforms.
''' </summary>
''' <remarks>
''' <p>Name: Controls_SecurityGroups.ascx.vb</p>
''' <p>Version: 11.4</p>
''' <p>Date: 26.05.21</p>
'''</remarks>
Partial Public Class Controls_SecurityGroups
    Inherits System.Web.UI.UserControl

    Private m_Loaded As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Loads the list of available groups
    ''' </summary>
    Public Sub LoadGroups()
        ' Same as LoadGroups(False), so no auto-assigned groups are pre-checked.
        LoadGroups(False)
    End Sub

    ''' <summary>
    ''' Loads the list of available groups
    ''' </summary>
    Public Sub LoadGroups(checkAutos As Boolean)
        ' Once bound, later calls do nothing, so auto-assigned groups are only checked if the
        ' first call passes True.
        If Not m_Loaded Then
            Dim Groups As GroupCollection = GroupController.GetGroups(UserSettings.BusinessUnit)

            For Each grp As Group In Groups
                If grp.IsSystemGroup Then
                    ' Only system group names are localised; other names show as stored.
                    grp.Name = General.LocaliseGroupName(grp.Name)
                End If
            Next

            chkGroups.DataSource = Groups
            chkGroups.DataBind()

            'Apply auto assigned
            If checkAutos Then
                ' Index i addresses the item bound from Groups(i); this holds only because the
                ' list was bound from this same collection just above.
                For i = 0 To Groups.Count - 1
                    If Groups(i).IsAutoAssigned Then
                        chkGroups.Items.Item(i).Selected = True
                    End If
                Next
            End If

            m_Loaded = True
        End If
    End Sub

    ''' <summary>
    ''' Loads groups onto the folder
    ''' </summary>
    Public Sub LoadFolderGroups(folderGrps As FolderGroupCollection)
        LoadGroups()

        For Each itm As ListItem In chkGroups.Items
            For Each master In folderGrps
                ' Selection is only set, never cleared, so it adds to any items already checked.
                If itm.Value = master.GroupGuid.ToString Then
                    itm.Selected = True
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Loads the template groups and applies the selected status.
    ''' </summary>
    Public Sub LoadTemplateGroups(templateGrps As DataObjects.UserGroups)
        LoadGroups()

        For Each itm As ListItem In chkGroups.Items
            For Each master As DataObjects.UserGroup In templateGrps
                If itm.Value = master.GroupGuid.ToString Then
                    itm.Selected = True
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Gets the list of selected groups.
    ''' </summary>
    Public Function GetSelectedGroups() As GroupCollection
        Dim groups As New GroupCollection
        Dim TempGroupID As Integer

        For Each itm As ListItem In chkGroups.Items
            If itm.Selected Then
                Dim grp As New Group
                TempGroupID += 1
                ' Each selected group gets a distinct negative id in list order, -1, -2, -3, and
                ' never a positive one.
                grp.GroupId = -TempGroupID
                grp.GroupGuid = New Guid(itm.Value)
                grp.Name = itm.Text
                groups.Add(grp)
            End If
        Next

        Return groups
    End Function

End Class
