' Holds a task list's state history for display, with each TaskListState describing one state's
' assignment, lock and completion.
Imports Cybevex.Model
Imports Cybevex.Common

Public Class TaskHistoryViewModel
    Public Property TaskListGuid As Guid
    Public Property ProjectName As String
    Public Property TaskListStates As List(Of TaskListState)

    ''' <summary>
    ''' Only the GUID is set here; ProjectName and TaskListStates stay Nothing until assigned.
    ''' </summary>
    Public Sub New(taskListGuid As Guid)
        Me.TaskListGuid = taskListGuid
    End Sub
End Class

Public Class TaskListState
    Public Property TaskListStateId As Guid
    Public Property TaskListId As Guid
    Public Property AssignedType As TaskListStateAssignedType
    Public Property ProjectGroupGuid As Guid
    Public Property LockedByUserGuid As Guid
    Public Property LockedByUserName As String
    Public Property LockedByName As String
    Public Property StateName As String
    Public Property CreatedDateUTC As Date
    Public Property AssignedToUserName As String
    Public Property AssignedToName As String
    Public Property AssignedToGroupName As String
    Public Property CompletedDateUTC As Date?
    Public Property IsComplete As Boolean

    Public ReadOnly Property AssignedToDisplayName As String
        Get
            ' User assignments show the assignee's name. Any other assigned type is formatted from
            ' the group name together with the user who holds the lock.
            If AssignedType = TaskListStateAssignedType.User Then
                Return Functions.FormatDisplayName(AssignedToName, AssignedToUserName, False)
            End If
            Return Functions.FormatGroupUserName(AssignedToGroupName, LockedByName, LockedByUserName, False)
        End Get
    End Property
End Class
