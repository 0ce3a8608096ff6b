Imports System.Web.UI.WebControls
Imports Cybevex.Model
Imports Cybevex.Common

Partial Public Class TaskHistory
    Inherits BasePage

#Region "Members"
    ''' <summary>
    ''' Stays Guid.Empty when no ID is given.
    ''' </summary>
    Private m_TaskGuid As Guid
#End Region

#Region "Page Methods"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.Workflow)
        CType(Master, ManageMaster).SetPageContext(PageContexts.TaskHistory, "")

        ' A missing ID is allowed. Only an ID that is present but not a valid Guid sends the user
        ' back to the task list.
        If Not String.IsNullOrEmpty(Request("ID")) AndAlso Not System.Guid.TryParse(Request("ID"), m_TaskGuid) Then
            Response.Redirect("Tasks.aspx")
        End If

        ' These indexes must match the column order of the grid in the markup.
        grdTaskHistory.Columns(0).HeaderText = Resources.Strings.State
        grdTaskHistory.Columns(1).HeaderText = Resources.Strings.DateCreated
        grdTaskHistory.Columns(2).HeaderText = Resources.Strings.AssignedTo
        grdTaskHistory.Columns(3).HeaderText = Resources.Strings.DateCompleted

        BindTaskHistory()
    End Sub

#End Region

#Region "Display"
    ''' <summary>
    ''' Format the display assigned to user.
    ''' </summary>
    Public Function AssignedToDisplayName(ByVal assignedType As TaskListStateAssignedType, ByVal assignedToUsername As String, ByVal assignedToName As String, ByVal assignedToGroup As String, ByVal lockedByUsername As String, ByVal lockedByName As String) As String
        Dim name As String

        ' A user assignment shows the assigned user. Otherwise the group is shown along with the
        ' user who has it locked.
        If assignedType = TaskListStateAssignedType.User Then
            name = Functions.FormatDisplayName(assignedToName, assignedToUsername, True)
        Else
            name = Functions.FormatGroupUserName(assignedToGroup, lockedByName, lockedByUsername, True)
        End If

        Return name
    End Function

#End Region

#Region "Button Handlers"

    Private Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("Tasks.aspx")
    End Sub

#End Region

End Class
